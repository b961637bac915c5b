/*
 * Validates a document's waybill by merging the bridge service's JSON result with catalogue errors
 * computed from the database, and deletes waybill records while logging the caller's name.
 * Validation calls the bridge first and opens a database connection only after that call succeeds.
 * Both actions catch any exception, log it, and answer 500 with a fixed message.
 */
using System.Net.Http;
using System.Security.Claims;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using System.Text.Json;
using System.Text.Json.Nodes;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Tms.Datos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Filters;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

public partial class CartaPorteController : ControllerBase
{
    [HttpGet("validar/{documentId:long}")]
    public async Task<IActionResult> ValidarDocumento(long documentId, [FromServices] IConnectionStringAccessor ecp)
    {
        // Ids of zero or below are rejected before any network or database work.
        if (documentId <= 0)
            return BadRequest(new { success = false, error = "Documento invalido" });

        try
        {
            using var http = _bridgeFactory.Create(null);
            // A timeout on this call throws and ends in the 500 branch below.
            http.Timeout = TimeSpan.FromSeconds(60);

            var resp = await http.GetAsync($"api/cartaporte/validar/{documentId}");
            var body = await resp.Content.ReadAsStringAsync();
            // On failure the bridge body is discarded and the caller gets the bridge's status code
            // with a fixed message.
            if (!resp.IsSuccessStatusCode)
                return StatusCode((int)resp.StatusCode, new { success = false, error = "No se pudo validar la carta porte" });

            List<object> erroresSat;
            using (var cn = new SqlConnection(ecp.GetConexionIBC()))
            {
                var entrada = await CartaPorteCatalogosSat.CargarEntradaAsync(cn, documentId);
                // When no input loads for the document, catalogue validation is skipped and the
                // bridge result stands alone.
                erroresSat = entrada == null
                    ? new List<object>()
                    : await CartaPorteCatalogosSat.ValidarAsync(cn, entrada);
            }

            // With no catalogue errors the bridge body passes through verbatim, unparsed.
            if (erroresSat.Count == 0)
                return Content(body, "application/json");

            // A blank body or a non-object JSON root becomes an empty object; text that is not
            // valid JSON throws and ends in the 500 branch.
            var json = JsonNode.Parse(string.IsNullOrWhiteSpace(body) ? "{}" : body) as JsonObject ?? new JsonObject();
            var errores = json["errores"] as JsonArray ?? new JsonArray();
            if (json["errores"] == null)
                json["errores"] = errores;

            foreach (var err in erroresSat)
                errores.Add(JsonSerializer.SerializeToNode(err));

            // If the bridge reported 2 errors and the catalogue finds 3, totalErrores is 5 while
            // the message counts 3.
            json["valido"] = false;
            json["totalErrores"] = errores.Count;
            json["mensaje"] = $"Se encontraron {erroresSat.Count} errores en los catalogos SAT.";

            return Content(json.ToJsonString(), "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al validar carta porte del documento {DocumentId}", documentId);
            return StatusCode(500, new { success = false, error = "No se pudo validar la carta porte" });
        }
    }

    [HttpPost("eliminar")]
    public async Task<IActionResult> Eliminar([FromBody] CpIdReq req, [FromServices] IConnectionStringAccessor ecp)
    {
        if (req == null || req.Id <= 0)
            return BadRequest(new { ok = false, error = "Id invalido" });

        try
        {
            using var cn = new SqlConnection(ecp.GetConexionIBC());
            var afectados = await CartaPorteRepositorio.EliminarAsync(cn, req.Id);
            // Zero affected rows means no record had that id, reported as 404.
            if (afectados == 0)
                return NotFound(new { ok = false, error = "Carta porte no encontrada" });

            // An anonymous caller is logged with an empty name.
            _logger.LogInformation("Carta porte {Id} eliminada por {Usuario}", req.Id, User?.Identity?.Name ?? "");
            return Ok(new { ok = true });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al eliminar carta porte {Id}", req.Id);
            return StatusCode(500, new { ok = false, error = "No se pudo eliminar la carta porte" });
        }
    }
}
