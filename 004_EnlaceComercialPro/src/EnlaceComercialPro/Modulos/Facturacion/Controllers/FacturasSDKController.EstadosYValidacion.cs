/*
 * Answers two staff endpoints: a JSON list of document states, served through a catalogue cache,
 * and a check of a pasted list of document numbers. The check splits and deduplicates the numbers,
 * queries them with the caller's client id, and refuses the call if any row belongs to another
 * client. Any failure in the check is logged and answered with a generic 500.
 */
using Dapper;
using EnlaceComercialPro.ExtensionMethods;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Facturacion.Modelos;
using EnlaceComercialPro.Modulos.Facturacion.Servicios;
using EnlaceComercialPro.Seguridad;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Data;
using System.Linq;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        /// <summary>GET /api/facturas-sdk/estados</summary>
        [HttpGet("estados")]
        public async Task<IActionResult> GetEstados()
        {
            // The same SQL text goes to the cache helper and runs inside the factory, so the two
            // strings must stay identical.
            var json = await GetCatalogoJsonCacheadoAsync("SELECT Estado, EstadoDescripcion FROM Estados ORDER BY EstadoDescripcion", async () =>
            {
                using var connection = new SqlConnection(_connectionString);
                var estados = await connection.QueryAsync("SELECT Estado, EstadoDescripcion FROM Estados ORDER BY EstadoDescripcion");
                return JsonSerializer.Serialize(estados);
            });
            // A null from the helper yields an empty JSON array rather than an error.
            return json != null ? Content(json, "application/json") : Ok(Array.Empty<object>());
        }

        /// <summary>POST /api/facturas-sdk/validar-documentos</summary>
        [HttpPost("validar-documentos")]
        public async Task<IActionResult> ValidarDocumentos([FromBody] JsonElement body)
        {
            try
            {
                var coercedClienteId = User.ObtenerClienteId();
                // A missing "documentos" property throws here and ends as a 500; input "A1, A2;A1"
                // becomes ["A1","A2"].
                var documentos = (body.GetProperty("documentos").GetString() ?? "")
                    .Split(new[] { ',', ';', '\n', '\r', ' ' }, StringSplitOptions.RemoveEmptyEntries)
                    .Select(f => f.Trim()).Where(f => f.Length > 0).Distinct().ToList();

                // An empty, null or separator-only input gets a 400 before any connection opens.
                if (!documentos.Any())
                    return BadRequest(new { message = "No hay documentos para validar" });

                using var connection = new SqlConnection(_connectionString);
                // The client id goes to the query too, and the rows are still checked against it
                // afterwards.
                var resultados = (await connection.ValidarDocumentosAsync(documentos, coercedClienteId)).ToList();

                // VALIDACIÓN SECURITY: Verificar que todos los documentos devueltos pertenecen al cliente del usuario
                if (coercedClienteId != null && resultados.Any(r => r.ClienteId != coercedClienteId))
                    return Forbid();

                // A user with no client id gets every row without the ownership check.
                return Ok(resultados);
            }
            catch (Exception ex)
            {
                // Only this generic message reaches the caller; exception details stay in the log.
                HttpContext.LogError(ex, "[api/facturas-sdk/validar-documentos]", "Error validando documentos");
                return StatusCode(StatusCodes.Status500InternalServerError, new { message = "Error interno" });
            }
        }
    }
}
