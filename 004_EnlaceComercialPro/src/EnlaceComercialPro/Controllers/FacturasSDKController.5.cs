/*
 * Provides the sales-invoice controller's setup and a lookup of who an invoice is sent to. The
 * constructor keeps the injected services and reads the default company id. GetDestinatario reads
 * one document's customer name and emails with Dapper, then picks the address the UI should
 * prefill.
 */
using System.Net.Http.Json;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using EnlaceSuite.Shared.Models.Documentos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Dapper;

namespace EnlaceComercialPro.Controllers
{
    /// <summary>
    /// Facturas de venta emitidas via SDK Bridge (Facturador+).
    /// </summary>
    public partial class FacturasSDKController : ControllerBase
    {
        /// <summary>
        /// Evaluated on every access, so each new SqlConnection asks the accessor for the current
        /// string.
        /// </summary>
        private string _connectionString => _connectionStringAccessor.GetConexionIBC();

        public FacturasSDKController(
            IConfiguration configuration,
            ILogger<FacturasSDKController> logger,
            IConnectionStringAccessor connectionStringAccessor,
            BridgeHttpClientFactory bridgeFactory,
            SchemaCacheService schemaCache)
        {
            _config = configuration;
            _logger = logger;
            _connectionStringAccessor = connectionStringAccessor;
            _bridgeFactory = bridgeFactory;
            _schemaCache = schemaCache;
            // Falls back to 1 when the Contabilidad:DefaultEmpresaId setting is absent.
            _empresaId = configuration.GetValue<long>("Contabilidad:DefaultEmpresaId", 1);
        }

        /// <summary>
        /// Devuelve información del destinatario: nombre comercial + email. Si BusinessEntityEmail está
        /// vacío, fallback a MainContactEmail. Si tampoco hay, devuelve email = "" (UI debe pedirlo).
        /// </summary>
        [HttpGet("destinatario/{docId:long}")]
        public async Task<IActionResult> GetDestinatario(long docId)
        {
            // Zero and negative ids are rejected before any database work.
            if (docId <= 0) return BadRequest(new { success = false, message = "docId invalido." });

            try
            {
                using var db = new SqlConnection(_connectionString);
                // The LEFT JOINs keep the document row even without a matching entity, so Cliente
                // can come back null, while ISNULL turns missing emails into empty strings.
                var sql = @"
                    SELECT b.OfficialName AS Cliente,
                           ISNULL(m.BusinessEntityEmail,'') AS EmailPrincipal,
                           ISNULL(m.MainContactEmail,'')   AS EmailContacto
                    FROM docDocument d
                    LEFT JOIN orgBusinessEntity b WITH(NOLOCK) ON b.BusinessEntityID = d.BusinessEntityID
                    LEFT JOIN orgBusinessEntityMainInfo m WITH(NOLOCK) ON m.BusinessEntityID = d.BusinessEntityID
                    WHERE d.DocumentID = @id";
                var row = await db.QueryFirstOrDefaultAsync<dynamic>(sql, new { id = docId });
                // Only a missing document gives 404; a document with no emails still succeeds.
                if (row == null) return NotFound(new { success = false, message = "Documento no encontrado." });

                string emailPrincipal = ((string)row.EmailPrincipal ?? "").Trim();
                string emailContacto = ((string)row.EmailContacto ?? "").Trim();
                string email = !string.IsNullOrWhiteSpace(emailPrincipal) ? emailPrincipal : emailContacto;

                // source names the column the email came from, or "(sin registro)" when both were
                // blank.
                return Ok(new
                {
                    success = true,
                    email = email,
                    cliente = (string)row.Cliente ?? "",
                    source = !string.IsNullOrWhiteSpace(emailPrincipal) ? "BusinessEntityEmail"
                           : !string.IsNullOrWhiteSpace(emailContacto) ? "MainContactEmail"
                           : "(sin registro)"
                });
            }
            catch (Exception ex)
            {
                // Any query or conversion failure becomes a 500 carrying the exception text.
                return StatusCode(500, new { success = false, message = ex.Message });
            }
        }
    }
}
