/*
 * Implements part of an MVC controller for receivables: an HTTP GET action that checks whether a
 * document id exists in dbo.CuentasXCobrar and answers 200, 404 or 500, and a private helper that
 * lists document folders. The helper takes the folders from a stored query and adds the configured
 * fallback folder. Both rely on shared fields for the connection string, logger and fallback path.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Security.Claims;
using System.Text.Json;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

using Microsoft.AspNetCore.Hosting;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    public partial class FinanzasController : Controller
    {
        /// <summary>
        /// Verifica si un ID de documento existe en la base de datos.
        /// Endpoint: GET document/verify/{idDoc}
        /// </summary>
        [HttpGet("document/verify/{idDoc}")]
        public async Task<IActionResult> VerificarDocumento(long idDoc)
        {
            // Zero and negative ids return 400 before any database work.
            if (idDoc <= 0) 
                return BadRequest(new { error = "ID de documento inválido" });

            try
            {
                using var db = await Db.OpenAsync(_connectionString);
                const string sql = "SELECT 1 FROM dbo.CuentasXCobrar WHERE idDocumento = @idDoc";
                // The nullable int gives null when no row matches, so the result is 1 only for an
                // existing id, even if the id appears more than once.
                var result = await db.QueryFirstOrDefaultAsync<int?>(sql, new { idDoc });

                if (result == 1)
                {
                    return Ok(new { success = true });
                }
                
                return NotFound(new { error = "Documento no autorizado" });
            }
            catch (Exception ex)
            {
                // Any failure while opening the connection or querying is logged with the id and
                // answered with a generic 500.
                _logger.LogError(ex, "[VerificarDocumento] Error verificando documento {IdDoc}", idDoc);
                return StatusCode(500, new { error = "Error de sistema" });
            }
        }

        /// <summary>
        /// Obtiene la lista dinámica de rutas de documentos disponibles.
        /// Consulta la metadata de documentos con rutas distintas y combina con la ruta de respaldo.
        /// </summary>
        private async Task<List<string>> ObtenerListaRutasDocumentoAsync(SqlConnection db)
        {
            var rutas = new List<string>();

            try
            {
                var fromDb = await Proc.ObtenerDistinctRutaDocumentoAsync(db);
                // Null and whitespace-only paths are dropped.
                rutas.AddRange(fromDb.Where(r => !string.IsNullOrWhiteSpace(r)));
            }
            catch (Exception ex)
            {
                // A query failure is swallowed, so the list still gets the fallback and may
                // otherwise be empty.
                _logger.LogWarning(ex, "[ObtenerListaRutasDocumentoAsync] Error consultando metadata, usando solo respaldo");
            }

            // The fallback goes last, only when it is set and not already in the list; Contains
            // compares exactly and is case-sensitive.
            if (!string.IsNullOrWhiteSpace(_rutaDocumentosXml) && !rutas.Contains(_rutaDocumentosXml))
            {
                rutas.Add(_rutaDocumentosXml);
            }

            return rutas;
        }
    }
}
