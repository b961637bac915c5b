/*
 * Handles a POST that takes a positive numeric document id ("accion"), an optional action letter
 * and an optional replacement GUID, and forwards it to the bridge service. The body and the stored
 * Enlace_Estados row are checked first: attempts in progress, a prior link, tipo_estado,
 * CorrelativoERP, Numcot, an existing order and related documents, plus the replacement document
 * for Transpaso. Only after every check passes is the bridge called. Its JSON reply is read for
 * success, enProceso and cancellationStatusCode, and the result is reported back, with a bridge
 * error message passed on only when it looks short and plain.
 */
using System.Collections.Generic;
using System.Linq;
using System.Net.Http.Headers;
using System.Text.Json;
using EnlaceComercialPro.Filters;
using EnlaceSuite.Facturacion.EnlaceEstados;
using EnlaceSuite.Shared.AccionesDesktop;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers;

public partial class FacturasSDKController : ControllerBase
{
    [HttpPost("bancor/enlazar-sic-v3")]
    public async Task<IActionResult> EnlazarBancorSicV3([FromBody] JsonElement body)
    {
        try
        {
            if (!body.TryGetProperty("accion", out var accionProp))
                return BadRequest(new { success = false, message = "Body requiere 'accion'." });

            long correlativo = 0;
            // GetInt64 throws for a JSON string, a fraction or a non-number, so "5" or 5.5 end
            // here as a 400 rather than reaching the outer catch.
            try { correlativo = accionProp.GetInt64(); }
            catch { return BadRequest(new { success = false, message = "El parametro 'accion' debe ser un numero." }); }

            if (correlativo <= 0)
                return BadRequest(new { success = false, message = "El parametro 'accion' debe ser un numero positivo." });

            // A missing or JSON-null accion_letra falls back to Pedido, so older callers that send
            // only "accion" keep the Pedido path.
            string accion = body.TryGetProperty("accion_letra", out var aLetraProp)
                ? aLetraProp.GetString() ?? AccionesDesktopSdk.Pedido
                : AccionesDesktopSdk.Pedido;

            string correlativoExistente = body.TryGetProperty("correlativo_existente", out var cExistProp)
                ? cExistProp.GetString() ?? ""
                : "";

            // Any letter outside these four constants is rejected before the database is touched.
            var letrasValidas = new HashSet<string> { AccionesDesktopSdk.Transpaso, AccionesDesktopSdk.Pedido, AccionesDesktopSdk.FacturaElectronica, AccionesDesktopSdk.FacturaExenta };
            if (!letrasValidas.Contains(accion))
            {
                return BadRequest(new
                {
                    success = false,
                    message = $"'accion_letra' invalido: '{accion}'. Valores permitidos: '{AccionesDesktopSdk.Pedido}' (Pedido), '{AccionesDesktopSdk.Transpaso}' (Transpaso), '{AccionesDesktopSdk.FacturaElectronica}' (Factura TE), '{AccionesDesktopSdk.FacturaExenta}' (Venta exenta). Omitir para comportamiento historico (Pedido)."
                });
            }

            // Only Transpaso requires a replacement; for the other letters it is optional.
            if (accion == AccionesDesktopSdk.Transpaso && string.IsNullOrWhiteSpace(correlativoExistente))
                return BadRequest(new { success = false, message = "'correlativo_existente' es obligatorio para esta accion." });

            // A replacement, whenever given, must parse as a GUID, for every action letter.
            if (!string.IsNullOrWhiteSpace(correlativoExistente) &&
                !Guid.TryParse(correlativoExistente, out _))
            {
                return BadRequest(new
                {
                    success = false,
                    message = "'correlativo_existente' invalido: '" + correlativoExistente + "'. Debe ser un GUID."
                });
            }

            // Database errors, including runtime binder errors from a member missing on the
            // dynamic row, are caught below and become a generic 500.
            try
            {
                using var cn = new SqlConnection(_connectionString);

                // The row comes back as dynamic, so each property below is resolved at runtime,
                // and null columns are checked before any cast.
                dynamic doc = await EnlaceEstadosLoader.CargarSinFiltroEstado(cn, correlativo);

                if (doc == null)
                    return NotFound(new { success = false, message = $"Documento {correlativo} no encontrado en Enlace_Estados." });

                int intentosEnCurso = doc.IntentosEnCurso != null ? (int)doc.IntentosEnCurso : 0;
                if (intentosEnCurso > 0)
                    return BadRequest(new
                    {
                        success = false,
                        message = $"Documento {correlativo} tiene {intentosEnCurso} intento(s) en curso."
                    });

                // A link timestamp with no order number means an earlier request is still pending,
                // so this returns 409 with enProceso true instead of allowing a second submission.
                if (doc.EnlaceSicV3Ts != null && doc.NroPedido == null)
                    return Conflict(new
                    {
                        success = false,
                        enProceso = true,
                        message = $"Ya enlazado hace {(DateTime)doc.EnlaceSicV3Ts:yyyy-MM-dd HH:mm:ss}. No reintentar."
                    });

                // A null tipo_estado counts as 0 and is rejected the same way as any value other
                // than 3.
                int tipoEstado = doc.TipoEstado != null ? (int)doc.TipoEstado : 0;
                if (tipoEstado != 3)
                    return BadRequest(new
                    {
                        success = false,
                        message = $"Documento {correlativo} tiene tipo_estado={tipoEstado}; se requiere 3."
                    });

                string correlativoERP = doc.CorrelativoERP as string ?? "";
                // Blank values and the all-zero GUID are both rejected here.
                if (string.IsNullOrWhiteSpace(correlativoERP) || correlativoERP == "00000000-0000-0000-0000-000000000000")
                    return BadRequest(new
                    {
                        success = false,
                        message = $"Documento {correlativo} tiene CorrelativoERP invalido ('{correlativoERP}')."
                    });

                // Short-circuiting keeps NumcotValidoAsync from running when Numcot is null or 0.
                bool numcotValido = doc.Numcot != null && Convert.ToInt64(doc.Numcot) != 0 && await NumcotValidoAsync(cn, Convert.ToInt32(doc.Numcot));

                // A Numcot of 0 passes, because the right side is false; Numcot 57 passes only if
                // NumcotValidoAsync returned true, and a null Numcot always fails.
                if (doc.Numcot == null || (Convert.ToInt64(doc.Numcot) != 0 && !numcotValido))
                    return BadRequest(new { success = false, message = "Documento sin Numcot valido." });

                if (doc.NroPedido != null)
                    return BadRequest(new
                    {
                        success = false,
                        message = $"Documento {correlativo} ya tiene pedido asociado."
                    });

                // Any count above zero blocks the request until the related documents are dealt
                // with.
                int relacionados = await EnlaceEstadosLoader.BuscarPedidoDuplicado(cn, correlativo);
                if (relacionados > 0)
                    return BadRequest(new
                    {
                        success = false,
                        message = $"Documento {correlativo} tiene {relacionados} documento(s) relacionado(s) vigente(s). " + "Resuelvalos antes de continuar."
                    });

                if (accion == AccionesDesktopSdk.Transpaso)
                {
                    // Both sides are trimmed and compared without regard to case, so " ABC… " and
                    // "abc…" count as the same document.
                    if (string.Equals(correlativoExistente.Trim(), correlativoERP.Trim(), StringComparison.OrdinalIgnoreCase))
                        return BadRequest(new { success = false, message = "'correlativo_existente' no puede ser el mismo documento." });

                    dynamic docExistente = await EnlaceEstadosLoader.CargarPorCorrelativoERP(cn, correlativoExistente.Trim());

                    if (docExistente == null)
                        return BadRequest(new { success = false, message = "'correlativo_existente' no encontrado en Enlace_Estados." });

                    // The replacement must share the source's Numcot, have tipo_estado 3, carry no
                    // order number and have no attempts in progress; any single mismatch gives the
                    // same 400.
                    if (docExistente.Numcot == null
                        || Convert.ToInt64(docExistente.Numcot) != Convert.ToInt64(doc.Numcot)
                        || Convert.ToInt32(docExistente.TipoEstado) != 3
                        || docExistente.NroPedido != null
                        || Convert.ToInt32(docExistente.IntentosEnCurso) > 0)
                        return BadRequest(new { success = false, message = "'correlativo_existente' no es valido para esta accion." });
                }
            }
            catch (Exception exDb)
            {
                _logger.LogError(exDb, "[FacturasSDK] Error validando documento correlativo={Correlativo}", correlativo);
                return StatusCode(500, new { success = false, message = "Error interno." });
            }

            // The bridge client is disposed when the method returns.
            using var bridge = _bridgeFactory.Create();
            // The timeout is set on the client before the POST, so this call can wait up to three
            // minutes.
            bridge.Timeout = TimeSpan.FromMinutes(3);

            // Only the action letter and replacement are caller-supplied and escaped; an empty
            // replacement is sent as an empty CorrelativoExistente value.
            var url = $"/api/bridge/pseudo-desktop/NumeroInterno/{correlativo}?FechasBancoR5=TodasConFecha&1Billetes2Lista=1&Autorizar=1&InsertarBancoR300Actual=S&comorevision=1&N1N2N3=11&Enriquecer=0&Eliminar=0&TipoEntorno=1&RespetarAutorizadoSinConsultar=1&RespetarEstadoBancoR=0&AccionBancoR=A&Action={Uri.EscapeDataString(accion)}&CorrelativoExistente={Uri.EscapeDataString(correlativoExistente)}";

            _logger.LogInformation("[FacturasSDK] enlazar-sic-v3 correlativo={Correlativo} accion={Accion} existente={Existente}",
                correlativo, accion, correlativoExistente);

            var resp = await bridge.PostAsync(url, null);

            var json = await resp.Content.ReadAsStringAsync();
            // The body is read before the status check so that failures can be logged with the
            // bridge's own text.
            if (!resp.IsSuccessStatusCode)
            {
                _logger.LogWarning("[FacturasSDK] enlazar-sic-v3 correlativo={Correlativo} bridge_status={Status} body={Body}",
                    correlativo, (int)resp.StatusCode, json);
                // The bridge's HTTP status is passed on unchanged, but its body is kept out of the
                // response.
                return StatusCode((int)resp.StatusCode, new { success = false, message = "Bridge devolvio error" });
            }

            JsonElement root;
            try
            {
                // A reply that is not valid JSON becomes a 502, kept apart from bridge HTTP
                // errors.
                root = JsonSerializer.Deserialize<JsonElement>(json);
            }
            catch (JsonException)
            {
                _logger.LogWarning("[FacturasSDK] enlazar-sic-v3 respuesta no JSON correlativo={Correlativo} body={Body}",
                    correlativo, json);
                return StatusCode(502, new { success = false, message = "Respuesta del bridge no es JSON valido." });
            }

            // Only a literal JSON true counts; the string "true", 1, a missing property or a
            // non-object root all read as false.
            bool LeerBool(string nombre) =>
                root.ValueKind == JsonValueKind.Object
                && root.TryGetProperty(nombre, out var v)
                && v.ValueKind == JsonValueKind.True;

            // A non-string or missing property reads as an empty string, so callers never receive
            // null.
            string LeerString(string nombre) =>
                root.ValueKind == JsonValueKind.Object
                && root.TryGetProperty(nombre, out var v)
                && v.ValueKind == JsonValueKind.String
                    ? v.GetString() ?? ""
                    : "";

            bool exito = LeerBool("success");
            bool enProceso = LeerBool("enProceso");
            string cancellationStatusCode = LeerString("cancellationStatusCode");

            // The full bridge body and the user name, or "(anonimo)", are logged for every parsed
            // reply, whether or not it succeeded.
            _logger.LogInformation("[FacturasSDK] enlazar-sic-v3 correlativo={Correlativo} ok={Ok} enProceso={EnProceso} codigo={Codigo} usuario={Usuario} body={Body}",
                correlativo, exito, enProceso, cancellationStatusCode, User?.Identity?.Name ?? "(anonimo)", json);

            // A failed operation still returns 200, with success false, so clients must read the
            // flag and not only the status.
            if (!exito)
            {
                string error = LeerString("error");
                string mensaje = "El bridge no pudo completar la operacion.";
                // For example "ERROR: Documento bloqueado" is shown as "El bridge rechazo la
                // solicitud: Documento bloqueado", while text of more than 300 characters, text
                // starting with "at ", text mentioning "exception" or text with a newline keeps
                // the generic message.
                if (error.StartsWith("ERROR:", StringComparison.OrdinalIgnoreCase))
                {
                    string detalle = error.Substring("ERROR:".Length).Trim();
                    if (detalle.Length > 0
                        && detalle.Length <= 300
                        && !detalle.StartsWith("at ", StringComparison.OrdinalIgnoreCase)
                        && detalle.IndexOf("exception", StringComparison.OrdinalIgnoreCase) < 0
                        && detalle.IndexOf("\n", StringComparison.Ordinal) < 0)
                    {
                        mensaje = "El bridge rechazo la solicitud: " + detalle;
                    }
                }
                else if (LeerBool("tieneMensaje"))
                {
                    mensaje = LeerString("message");
                }

                return Ok(new { success = false, message = mensaje, cancellationStatusCode });
            }

            // Success echoes the action letter as motivo and the replacement as sustitucion, and
            // enProceso chooses between the in-progress and completed messages.
            return Ok(new
            {
                success = true,
                enProceso,
                cancellationStatusCode,
                motivo = accion,
                sustitucion = correlativoExistente,
                message = enProceso ? "Solicitud en proceso." : "Solicitud completada."
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[FacturasSDK] Excepcion enlazar-sic-v3");
            // Only an InvalidOperationException message reaches the client; every other exception
            // is reported as "Ver log".
            return StatusCode(500, new { success = false, message = ex is InvalidOperationException ? ex.Message : "Ver log" });
        }
    }
}
