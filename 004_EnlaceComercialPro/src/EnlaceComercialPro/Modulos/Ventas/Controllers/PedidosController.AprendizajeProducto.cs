/*
 * Handles a POST that checks and forwards a learn-product request to the orders service, and finds
 * candidate documents whose line quantities match a given map of line id to quantity. The endpoint
 * checks access before fields: it returns 403, then 400, and returns 500 with a log entry if
 * saving throws. The helper loads candidate ids, reads each candidate's lines and keeps exact
 * matches.
 */
using System.Security.Claims;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Ventas.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Options;
using UglyToad.PdfPig;
using System.Security.Cryptography;
using EnlaceSuite.Shared;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
    public partial class PedidosController : ControllerBase
    {
        [HttpPost("learn-product")]
        public async Task<IActionResult> LearnProduct([FromBody] DiccionarioAprendizaje data)
        {
            // A null body gets Forbid rather than BadRequest, because it fails the same check as a
            // customer who may not be accessed.
            if (data == null || !ClientePermitido(data.ClienteId))
            {
                return Forbid();
            }

            if (data.ProductID <= 0 || string.IsNullOrWhiteSpace(data.FraseWhatsApp))
            {
                return BadRequest(new { success = false, message = "Debe indicar ProductID y una frase." });
            }

            try
            {
                await _pedidosService.AprenderProductoAsync(data);
                return Ok(new { success = true });
            }
            catch (Exception ex)
            {
                // Only the ids are logged, not the phrase.
                _logger.LogError(ex, "Error en Beecommerce LearnProduct. ClienteId={ClienteId}, ProductID={ProductID}", data.ClienteId, data.ProductID);
                return StatusCode(StatusCodes.Status500InternalServerError, new { success = false, message = "No se pudo guardar la asignación." });
            }
        }

        private static async Task<List<long>> BuscarDocumentosConMismaFirmaAsync(SqlConnection db, IReadOnlyDictionary<long, decimal> firma, long beid, int moduleId, long docBase, long sourceDocId)
        {
            var l = new List<long>();
            // A null or empty map returns no matches, even for documents with no lines.
            if (firma == null || firma.Count == 0) return l;
            foreach (var c in (await ObtenerDocumentosDerivadosAsync(db, beid, moduleId, docBase, sourceDocId)).ToList())
            {
                var fc = (await ObtenerFirmaLineasAsync(db, c)).ToList();
                // Counts must be equal first, so a candidate with extra or missing lines is
                // skipped without comparing quantities.
                if (fc.Count == firma.Count)
                {
                    var sw = true;
                    foreach (var (linAddId, qty) in fc)
                    {
                        // Quantities differing by less than 0.0001 count as equal: 2.00005 against
                        // 2 matches, but 2.0001 against 2 does not.
                        if (!firma.TryGetValue(linAddId, out var qAhora) || Math.Abs(qAhora - qty) >= 0.0001m)
                        {
                            sw = false;
                            break;
                        }
                    }
                    if (sw) l.Add(c);
                }
            }
            return l;
        }
    }
}
