/*
 * Stamps one invoice draft in a set order. The draft is reserved on an open SQL connection, the
 * bridge is called over HTTP, and its reply is read for a success flag and error text. The outcome
 * then goes to the audit log. The connection and the reserved flag are shared with the finally
 * block, so the reservation is released on every exit once it was taken.
 */
using System.Net.Http.Json;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers;

/// <summary>
/// Timbrado manual de facturas SDK: reserva el borrador y lo manda a timbrar
/// a través del puente.
/// </summary>
public partial class FacturasSDKController : ControllerBase
{
    [NonAction] // POST timbrar is served by the main part, which keeps stamping disabled and holds its permission checks
    [HttpPost("timbrar")]
    public async Task<IActionResult> Timbrar([FromBody] long documentId)
    {
        // Zero and negative ids are rejected before any connection is opened.
        if (documentId <= 0)
            return BadRequest(new { success = false, message = "Documento inválido." });

        SqlConnection? con = null;
        var reservado = false;
        try
        {
            con = new SqlConnection(_connectionString);
            await con.OpenAsync();

            // OCC: sólo reserva el documento si sigue siendo un borrador.
            if (await con.ReservarBorradorAsync(documentId) <= 0)
                return Conflict(new { success = false, message = "El documento se modificó o ya no es un borrador. Recarga la vista y elígelo de nuevo." });
            // This is set only after the reservation succeeds, so returning a conflict never
            // triggers a release in the finally block.
            reservado = true;

            // When no UUID is found, the numeric id serves as the folio, so document 42 is logged
            // and returned as folio "42".
            var folio = await con.OptenerFacturaUuidAsync(documentId) ?? documentId.ToString();

            // El timbre lo ejecuta el puente (SDK remoto) por HTTP.
            using var puente = _bridgeFactory.Create();
            puente.Timeout = TimeSpan.FromMinutes(5); // el SDK tarda
            var peticion = new System.Net.Http.StringContent(
                System.Text.Json.JsonSerializer.Serialize(new { documentId }),
                System.Text.Encoding.UTF8, "application/json");
            var respuesta = await puente.PostAsync("api/pac/timbrar", peticion);
            var cuerpo = await respuesta.Content.ReadAsStringAsync();

            // Success needs both a 2xx status and a body whose success property is literally true.
            // An empty body parses as an empty object, and a body that is not JSON leaves success
            // false and the error null.
            var exitoPac = false;
            string? errorPac = null;
            try
            {
                using var doc = System.Text.Json.JsonDocument.Parse(
                    string.IsNullOrWhiteSpace(cuerpo) ? "{}" : cuerpo);
                exitoPac = respuesta.IsSuccessStatusCode
                    && doc.RootElement.TryGetProperty("success", out var s) && s.ValueKind == System.Text.Json.JsonValueKind.True;
                if (doc.RootElement.TryGetProperty("error", out var e) && e.ValueKind == System.Text.Json.JsonValueKind.String)
                    errorPac = e.GetString();
            }
            catch { /* cuerpo no JSON */ }

            var usuario = User?.Identity?.Name ?? "Admin";
            // A failed audit write is only logged and never changes the result returned to the
            // caller.
            try
            {
                await con.EscribirBitacoraAsync(usuario,
                    exitoPac ? "TIMBRO_PAC" : "ERROR_TIMBRADO_PAC",
                    $"Factura {folio} (doc {documentId}): " + (exitoPac ? "OK" : "ERROR: " + (errorPac ?? "error")),
                    HttpContext.Ip());
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "No se pudo escribir bitácora de timbrado");
            }

            // Any other failure, including a 200 without success true, becomes 502, with the
            // bridge's error text as the message when present.
            if (!exitoPac)
            {
                // Un 422 del puente se devuelve tal cual.
                var status = (int)respuesta.StatusCode == 422 ? 422 : 502;
                return StatusCode(status, new { success = false, message = errorPac ?? "No se pudo timbrar vía el puente." });
            }

            _logger.LogInformation("Timbrado manual OK: {Folio} (doc {Id}) por {Usuario}",
                folio, documentId, usuario);
            return Ok(new { success = true, documentId, folio, message = $"Factura {folio} timbrada correctamente." });
        }
        catch (Exception ex)
        {
            // Failures while connecting, reserving or calling the bridge end here as a 500, and
            // the reservation is still released.
            _logger.LogError(ex, "Error al timbrar documento {Id}", documentId);
            return StatusCode(500, new { success = false, message = "Error interno al timbrar." });
        }
        finally
        {
            if (con is not null)
            {
                if (reservado)
                {
                    // Release and dispose errors are swallowed so they cannot replace the response
                    // already chosen.
                    try { await con.LiberarReservaBorradorAsync(documentId); } catch { }
                }
                try { await con.DisposeAsync(); } catch { }
            }
        }
    }
}
