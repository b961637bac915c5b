/*
 * Serves two attendance endpoints that share one flow: validate the body, open a connection,
 * confirm the needed table exists, resolve the employee's school, and check it with
 * FueraDeAlcanceAsync before any write or send. Enlace stores a QR token through
 * AsistenciaDatos.SiembraQrAsync and builds a link from it. It then either returns the link, sends
 * it through an active WhatsApp relay, or sends it through IAsistenciaAvisos. Facial switches one
 * facial record on or off and reports a status read afterwards. Any exception is logged and
 * becomes a generic 503.
 */
#nullable disable
#pragma warning disable CS8618, 1998
using System.Globalization;
using System.Linq;
using System.Text.Json;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http.Features;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

/// <summary>
/// Asistencia remota: enlaces QR de marcación y activación del calco facial.
/// </summary>
public partial class AsistenciaController : ControllerBase
{
    /// <summary>POST /enlace — genera el enlace QR de asistencia y, si se pide, lo envía al docente.</summary>
    [HttpPost("enlace")]
    public async Task<IActionResult> Enlace([FromBody] EnlaceDto d)
    {
        if (d == null || d.ExpedienteId <= 0) return BadRequest(new { mensaje = "Falta el empleado." });
        var tipo = (d.Tipo ?? "").Trim().ToUpperInvariant();
        if (!AsistenciaCalculo.Tipos.Contains(tipo)) tipo = "";
        // The company comes from _personal; the request stops with 400 when
        // EmpresaResuelta.LaSombra accepts it.
        var a = _personal.Empresa; if (EmpresaResuelta.LaSombra(a)) return BadRequest(new { mensaje = "Seleccione empresa explícitamente." });
        try
        {
            await using var cx = Db(); await cx.OpenAsync();
            if (!await AsistenciaDatos.TablaExisteAsync(cx, "Asistencia.PlantillaQR")) return SinTabla();
            var (escuelaEmp, user, contacto, nom) = await AsistenciaDatos.ContextoEmpleadoAsync(cx, d.ExpedienteId);
            if (escuelaEmp == 0) return NotFound(new { mensaje = "Empleado no encontrado." });
            if (await FueraDeAlcanceAsync(cx, escuelaEmp)) return Forbid();
            if (string.IsNullOrWhiteSpace(user)) return BadRequest(new { mensaje = "El empleado no tiene docente ligado." });
            // The value read here is parsed as the link lifetime in minutes, which the messages
            // show to the user as "vence en {sigv} minutos"; if it is not an integer, 3 is used.
            var sigRaw = await QrFirmador.AppSecretBase64Async(cx, 30);
            if (!int.TryParse(sigRaw, out var sigv)) sigv = 3;
            // Returning a link rather than sending it raises the lifetime to at least 2 minutes,
            // so a stored value of 1 becomes 2.
            if (!d.Enviar) sigv = Math.Max(sigv, 2);
            IAsistenciaAvisos avisos = null;
            // All send preconditions are checked before the token is stored, so a failed check
            // leaves no QR row behind.
            if (d.Enviar)
            {
                if (await AsistenciaDatos.AppSecretB64Async(cx, 31) == null)
                    return BadRequest(new { mensaje = "Vincule el docente en Comunicaciones → Integración con Google Calendar." });
                if (AsistenciaCalculo.NormalizarTelefono(contacto) == null)
                    return BadRequest(new { mensaje = "El docente no tiene un contacto válido para el envío." });
                avisos = HttpContext.RequestServices.GetService<IAsistenciaAvisos>();
                // The notification service is required even when the relay path below ends up
                // sending the message.
                if (avisos == null) return StatusCode(503, new { mensaje = "El servicio de envío no está disponible." });
            }
            // The contact is stored only when sending. The returned text is escaped into the query
            // string of both links.
            var qrJson = await AsistenciaDatos.SiembraQrAsync(cx, a, escuelaEmp,
                string.IsNullOrEmpty(tipo) ? null : tipo, d.Enviar ? contacto : null, sigv, null, Usuario);
            // This link uses the incoming request's scheme and host. It serves the notification
            // path and the plain response.
            var url = $"{Request.Scheme}://{Request.Host}/EnlaceComercialPro/aula/QR?t={Uri.EscapeDataString(qrJson)}";
            // The relay is looked up only when sending; if it is missing or not EnUso, control
            // falls through to the notification service.
            var relayE = d.Enviar ? HttpContext.RequestServices.GetService<IWhatsAppRelay>() : null;
            if (relayE != null && relayE.EnUso)
            {
                var publicaE = relayE.UrlPublica();
                // The relay message must point at the configured public address, so an unset
                // address stops the request with 400 after the token was already stored.
                if (publicaE == null) return BadRequest(new { mensaje = "Configure la URL pública del canal WhatsApp: sin ella el enlace enviado resolvería a una dirección inalcanzable (Integraciones → WhatsApp)." });
                var (okE, sinVentanaE, errorE) = await relayE.EnviarAsync(contacto,
                    $"Buen día {nom}:\n\nTiene pendiente la marcación de su asistencia para el día de hoy.\n\nSigue el enlace que tienes abajo para registrarla; vence en {sigv} minutos.",
                    "Marcación pendiente", publicaE + "/EnlaceComercialPro/aula/QR?t=" + Uri.EscapeDataString(qrJson));
                if (okE) return Ok(new { ok = true, mensaje = "Enlace de asistencia enviado.", minutos = sigv });
                // sinVentanaE selects the 24-hour-window message, which names the relay number;
                // otherwise the relay's error text is shown.
                return BadRequest(new
                {
                    mensaje = sinVentanaE
                        ? "El docente no ha escrito al WhatsApp institucional " + relayE.Numero + " en las últimas 24 horas y la política de Meta no permite escribirle."
                        : "No se pudo enviar el mensaje: " + errorE
                });
            }
            // Whenever Enviar is true here, avisos is non-null because of the 503 check above.
            if (d.Enviar && avisos != null)
            {
                await avisos.EnviarEnlaceAsync(a, contacto,
                    $"Buen día {nom}:\n\nTiene pendiente la marcación de su asistencia para el día de hoy.\n\nSigue el enlace que tienes abajo para registrarla; vence en {sigv} minutos.",
                    "Marcación pendiente", url);
                _log.LogInformation("QR de asistencia {id} enviado por {u}", escuelaEmp, Usuario);
                return Ok(new { ok = true, mensaje = "Enlace de asistencia enviado.", minutos = sigv });
            }
            _log.LogInformation("QR de asistencia {id} generado por {u}", escuelaEmp, Usuario);
            return Ok(new { ok = true, url, minutos = sigv, mensaje = $"Enlace generado; vence en {sigv} minutos." });
        }
        catch (Exception ex) { _log.LogWarning(ex, "/enlace", Array.Empty<object>()); return StatusCode(503, new { mensaje = "No se pudo completar la operación." }); }
    }

    /// <summary>POST /facial — activa o desactiva el calco facial de un empleado.</summary>
    [HttpPost("facial")]
    public async Task<IActionResult> Facial(int id, [FromBody] FacialDto d)
    {
        if (d == null) return BadRequest(new { mensaje = "Indique expediente y plantilla." });
        // Only activation needs the manage-employees permission; deactivating works without it.
        if (d.Activo && !PermiteE(Permisos.EmpleadosGestionar))
            return BadRequest(new { mensaje = "Inscribir la biometría facial requiere el permiso \u00abEmpleados» (su rol no lo tiene)." });
        try
        {
            await using var cx = Db(); await cx.OpenAsync();
            if (!await AsistenciaDatos.TablaExisteAsync(cx, "Asistencia.FacialEmpleado")) return SinTabla();
            // id identifies the facial record, not the employee; a zero expediente means no such
            // record.
            var (expId, escuelaId) = await AsistenciaDatos.ExpedienteDeFacialAsync(cx, id);
            if (expId == 0) return NotFound(new { mensaje = "Registro facial no encontrado." });
            // The scope is checked against the school of the record before SetActivoAsync writes.
            if (await FueraDeAlcanceAsync(cx, escuelaId)) return Forbid();
            await AsistenciaDatos.SetActivoAsync(cx, id, d.Activo);
            // The portal state is read after the update, so it reflects the new flag, and it
            // appears only in the activation message.
            var estado = await AsistenciaDatos.HuellaEstadoInternoAsync(cx, escuelaId);
            _log.LogInformation("Facial {id} activo={activo} por {u}", id, d.Activo, Usuario);
            return Ok(new
            {
                ok = true,
                mensaje = d.Activo
                    ? $"Calco facial activado — estado del portal {estado}."
                    : "Calco facial desactivado."
            });
        }
        catch (Exception ex) { _log.LogWarning(ex, "rol administradora /facial {id}", id); return StatusCode(503, new { mensaje = "No se pudo completar la operación." }); }
    }
}
#nullable restore
