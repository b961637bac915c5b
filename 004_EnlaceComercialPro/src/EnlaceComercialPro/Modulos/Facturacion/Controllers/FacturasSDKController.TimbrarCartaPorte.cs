/*
 * Stamps one waybill (carta porte) in response to a POST, running gates in a fixed order:
 * pre-stamp validation, a per-waybill lock on a pooled SQL connection, an existing-UUID check, a
 * readiness and already-stamped state check, then either a cooldown check or complement
 * preparation plus a stamping call to the local bridge and SAT catalog validation. Every path that
 * passes ends with the PDF request to the bridge, storing the PDF and returning the bridge's JSON.
 * The connection and lock opened early are shared by the later repository calls and released in
 * the finally block.
 */
using System.Data;
using System.Reflection;
using System.Text.Json;
using System.Text.Json.Nodes;
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        [NonAction] // POST timbrar is served by the TimbradoManual piece
        [HttpPost("timbrar")]
        public async Task<IActionResult> TimbrarCartaPorte([FromBody] JsonElement body)
        {
            SqlConnection? cn = null;
            string? lockToken = null;
            long idCartaPorteTimb = 0;
            try
            {
                var root = body.GetProperty("idCartaPorte");
                // The id may arrive as a JSON string or number; a null string becomes "0", while a
                // missing property or non-numeric text throws and ends in the generic 500 with the
                // id still 0 in the log.
                idCartaPorteTimb = root.ValueKind == JsonValueKind.String ? Int64.Parse(root.GetString() ?? "0") : root.GetInt64();

                // An absent or non-string attemptId becomes empty; it is only forwarded as the
                // x-correo-usuario header on the PDF request.
                var attemptId = body.TryGetProperty("attemptId", out var attemptJ) && attemptJ.ValueKind == JsonValueKind.String
                    ? attemptJ.GetString() ?? ""
                    : "";

                // Runs before any connection is opened, so a non-null blocking result returns 400
                // without taking the lock.
                var bloqueoConfirm = await ValidarPretimbreAsync(idCartaPorteTimb);
                if (bloqueoConfirm != null) return BadRequest(bloqueoConfirm);

                cn = new SqlConnection(_connectionString);
                await cn.OpenAsync();

                // A negative result means the lock was not taken; lockToken is still null, so the
                // finally block will not try to release it.
                if (await RutasAdquisicionRepository.AdquirirLockAsync(cn, idCartaPorteTimb) < 0)
                    return Conflict(new { success = false, message = "No se puede timbrar mientras otro procesamiento esta en curso." });

                // Only whether lockToken is non-null is read later, in the finally block, to
                // decide whether the lock must be released.
                lockToken = RutasAdquisicionRepository.NombreLockTimbrado(idCartaPorteTimb);
                // An existing UUID answers 200 with yaTimbrada = true rather than an error; the
                // lock is still released in finally.
                if (await RutasAdquisicionRepository.ObtenerUuidTimbradoAsync(cn, idCartaPorteTimb) != null)
                    return Ok(new { success = false, yaTimbrada = true, message = "La carta porte ya esta siendo timbrada." });

                var (idPostTim, postTimFechaTim, ppApiFechaTim) = await RutasAdquisicionRepository.ObtenerEstadosAsync(cn, idCartaPorteTimb);

                var moduloTrasladoTim = await RutasAdquisicionRepository.ContarRutasTrasladoAsync(cn, idCartaPorteTimb) > 0;
                var estadoTrasladoTim = idPostTim.HasValue
                    && idPostTim.Value != (int)DetalleCartaPorteTmsModule.EstadoPostTimbrado.ModuloTraslado
                    && await EsModuloTrasladoAsync(cn, idPostTim.Value);
                // Passes when the state is exactly ModuloTraslado, or when another state counts as
                // traslado and routes of that kind exist. Example: state null gives
                // estadoTrasladoTim false, so it is rejected as not ready.
                if (idPostTim != (int)DetalleCartaPorteTmsModule.EstadoPostTimbrado.ModuloTraslado
                    && !(estadoTrasladoTim && moduloTrasladoTim))
                {
                    return BadRequest(new { success = false, message = estadoTrasladoTim ? "Ataque" : "Carta porte no listo." });
                }

                // Either post-stamp date being set means stamping already happened.
                if (postTimFechaTim.HasValue || ppApiFechaTim.HasValue)
                    return BadRequest(new { success = false, message = "Carta porte ya timbrado." });

                if (!moduloTrasladoTim)
                {
                    // A failed cooldown query is logged and treated as 0 seconds, so it never
                    // blocks stamping.
                    var segsCooldown = 0;
                    try
                    {
                        segsCooldown = await ObtenerSegundosRestantesCooldownAsync(cn, idCartaPorteTimb);
                    }
                    catch (Exception exCooldownQ)
                    {
                        _logger.LogWarning(exCooldownQ, "TIMBRAR cooldown query failed for CP={CP}", idCartaPorteTimb);
                    }
                    if (segsCooldown > 0)
                        return BadRequest(new { success = false, cartaPorteInvalida = true, message = $"Carta porte iniciada hace poco. Espera {segsCooldown} segundos antes de timbrar." });
                }
                else
                {
                    // This branch runs only for waybills with traslado routes; others skip the
                    // bridge stamping call and go straight to the PDF step.
                    CartaPorteComplementoCfdi.Resultado resultadoTim;
                    try
                    {
                        using var cnConsolidarTim = new SqlConnection(_connectionString);
                        // Uses its own connection with soloValidar: true; any exception is turned
                        // into a failed Resultado so the user sees the data-completion message.
                        resultadoTim = await CartaPorteComplementoCfdi.ResolverComplementoTimbreOperativoAsync(cnConsolidarTim, idCartaPorteTimb, soloValidar: true);
                    }
                    catch (Exception exPrep)
                    {
                        _logger.LogError(exPrep, "Error preparando complemento carta porte en TIMBRAR CP={IdCP}", idCartaPorteTimb);
                        resultadoTim = new CartaPorteComplementoCfdi.Resultado(false, "No se pudo aplicar el complemento de carta porte.", false);
                    }
                    if (!resultadoTim.Ok)
                    {
                        return BadRequest(new
                        {
                            success = false,
                            cartaPorteInvalida = true,
                            message = "Antes de Timbrar debes dar clic en 'Actualizar customs y comodities', revisa y/o completa los datos requeridos. " + resultadoTim.Mensaje
                        });
                    }

                    try
                    {
                        using var http = _bridgeFactory.Create();
                        // Allows the bridge up to 600 seconds; a timeout here is caught by the
                        // catch below and returns 400, not the 202 path.
                        http.Timeout = TimeSpan.FromSeconds(600);
                        var resp = await http.GetAsync($"http://localhost:8080/api/cartaportes/{idCartaPorteTimb}");
                        var contenidoTim = await resp.Content.ReadAsStringAsync();
                        // An empty body is replaced with a fixed literal before parsing; any parse
                        // failure falls into the catch below.
                        var json = string.IsNullOrWhiteSpace(contenidoTim) ? ".000010204" : contenidoTim;

                        using var rootDoc = JsonDocument.Parse(json);

                        // Success needs both an HTTP success status and cfdiCreadoExitosamente
                        // being literally true.
                        if (!resp.IsSuccessStatusCode
                            || !rootDoc.RootElement.TryGetProperty("cfdiCreadoExitosamente", out var cfdiOk)
                            || cfdiOk.ValueKind != JsonValueKind.True)
                        {
                            // The bridge's cpCargarInfo, if present, is echoed back as errores;
                            // errorMessage is used only when it is a string.
                            object? cpCargarInfo2 = rootDoc.RootElement.TryGetProperty("cpCargarInfo", out var cpci2)
                                ? JsonSerializer.Deserialize<object>(cpci2.GetRawText())
                                : null;
                            var msgErr2 = rootDoc.RootElement.TryGetProperty("errorMessage", out var em2)
                                && em2.ValueKind == JsonValueKind.String ? em2.GetString() ?? "" : "Error al timbrar";
                            return BadRequest(new { success = false, cartaPorteInvalida = true, errores = cpCargarInfo2, message = "Error al timbrar la carta porte: " + msgErr2 + "." });
                        }

                        using var cnCatalogos = new SqlConnection(_connectionString);
                        var entradaSat = await CartaPorteCatalogosSat.ObtenerEntradaAsync(cnCatalogos, idCartaPorteTimb);
                        // A missing SAT entry yields an empty error list, so validation is skipped
                        // and the flow continues.
                        var erroresSat = entradaSat == null
                            ? new List<object>()
                            : await CartaPorteCatalogosSat.ValidarAsync(cnCatalogos, entradaSat);
                        if (erroresSat.Count > 0)
                            return BadRequest(new { success = false, cartaPorteInvalida = true, errores = erroresSat, message = $"La carta porte tiene {erroresSat.Count} error(es) de catálogos SAT." });
                    }
                    catch (Exception exTim)
                    {
                        _logger.LogError(exTim, "Error timbrando carta porte de traslado CP={IdCP}", idCartaPorteTimb);
                        return BadRequest(new { success = false, cartaPorteInvalida = true, message = "Error al timbrar la carta porte de traslado." });
                    }
                }

                using var httpPdf = _bridgeFactory.Create();
                // The PDF call has a 90-second limit; a timeout here reaches the
                // TaskCanceledException handler and returns 202.
                httpPdf.Timeout = TimeSpan.FromSeconds(90);
                using var reqPdf = new HttpRequestMessage(HttpMethod.Get, $"http://localhost:8080/api/cartaportes/pdf-enlacecomercialpro/{idCartaPorteTimb}");
                reqPdf.Headers.TryAddWithoutValidation("x-correo-usuario", attemptId);
                var respPdf = await httpPdf.SendAsync(reqPdf);
                var contentPdf = await respPdf.Content.ReadAsStringAsync();
                if (respPdf.IsSuccessStatusCode)
                {
                    // The PDF is stored as soon as the bridge reports success, before and
                    // regardless of whether its body is valid JSON.
                    await GuardarPdfPostTimbradoAsync(idCartaPorteTimb);
                    JsonObject? respuestaPdf = null;
                    // Unparseable text, or JSON that is not an object (AsObject throws), leaves
                    // null and triggers the fallback object below.
                    try { respuestaPdf = JsonNode.Parse(contentPdf)?.AsObject(); } catch { respuestaPdf = null; }
                    if (respuestaPdf == null)
                    {
                        _logger.LogWarning("pdf-enlacecomercialpro CP={IdCP} no regreso JSON valido: {Contenido}", idCartaPorteTimb, contentPdf);
                        respuestaPdf = new JsonObject
                        {
                            ["pdfExitoso"] = false,
                            ["errorMessage"] = "Timbrado y PDF Rentaza completados; el endpoint pdf-enlacecomercialpro no regresó JSON válido."
                        };
                    }
                    // Still 200 even when the fallback object with pdfExitoso = false is returned.
                    return Ok(respuestaPdf);
                }
                _logger.LogWarning("pdf-enlacecomercialpro HTTP {Status} CP={IdCP}: {Contenido}",
                    (int)respPdf.StatusCode, idCartaPorteTimb, contentPdf);
                // The bridge's failing status code is passed through unchanged to the caller.
                return StatusCode((int)respPdf.StatusCode, new { success = false, message = "Timbrado OK, pero el PDF de Rentaza falló." });
            }
            catch (TaskCanceledException exCancel)
            {
                _logger.LogWarning(exCancel, "Timbrado en curso o timeout CP={IdCP}", idCartaPorteTimb);
                // A cancelled or timed-out request is reported as in progress with 202, after
                // marking the waybill so.
                MarcarTimbradoEnCurso(idCartaPorteTimb);
                return StatusCode(202, new { success = false, message = $"El timbrado de la carta porte {idCartaPorteTimb} está en proceso. Espere a que el botón se habilite nuevamente." });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error timbrando CP={IdCP}", idCartaPorteTimb);
                // Also catches malformed input such as a missing idCartaPorte.
                return StatusCode(StatusCodes.Status500InternalServerError, new { success = false, message = "Error interno" });
            }
            finally
            {
                if (cn != null)
                {
                    try
                    {
                        // Errors while releasing are swallowed so the connection is always
                        // disposed.
                        if (lockToken != null)
                            await RutasAdquisicionRepository.RelajarLockAsync(cn, idCartaPorteTimb);
                    }
                    catch { }
                    await cn.DisposeAsync();
                }
            }
        }
    }
}
