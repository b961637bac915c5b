/*
 * Registers manual clock entries and renders attendance reports to PDF. ManualCoreAsync runs a
 * fixed chain of checks against one open connection: input shape, motive, age limit, employee
 * lookup, future time, scope, closed week and sick-leave overlap. Only after all of these pass
 * does it insert the entry. SolicitudAppAsync is the mobile-app entry point: it checks a cap on
 * pending requests and looks for a duplicate entry, then hands off to ManualCoreAsync flagged as
 * an employee request. Empresas and PdfAsync resolve optional services from the request container.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http.Features;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    /// <summary>
    /// Shares ManualCoreAsync with other callers, and the false flag selects this route's
    /// behaviour.
    /// </summary>
    [HttpPost("manual")]
    [ValidateAntiForgeryToken]
    [RequiresPermission("Nomina", "Empleados.Asistencia")]
    public Task<IActionResult> Manual([FromBody] ManualDto d) => ManualCoreAsync(d, false);

    private async Task<IActionResult> ManualCoreAsync(ManualDto d, bool delEmpleado)
    {
        // The tipo is computed with d?. before the null check, so a null body reaches the
        // BadRequest below instead of throwing.
        var tipo = (d?.Tipo ?? "").Trim().ToUpperInvariant();
        if (d is null || d.ExpedienteId <= 0 || d.FechaHora is null || !AsistenciaCalculo.Tipos.Contains(tipo))
            return BadRequest(new { mensaje = "Datos de la marca incompletos o tipo no válido." });

        var motivo = Limpio(d.Motivo, 500);
        if (motivo is null)
            return BadRequest(new { mensaje = "Indica el motivo de la marca manual." });

        var f = d.FechaHora.Value;
        // Seconds and fractions are dropped, so 08:17:45.300 is stored as 08:17:00.
        var fecha = new DateTime(f.Year, f.Month, f.Day, f.Hour, f.Minute, 0);

        try
        {
            using var cn = Db();
            await cn.OpenAsync();

            var cfg = await CfgManualAsync(cn);
            // The bound is a midnight, so a limit of 7 accepts any time from the start of the day
            // seven days back.
            if (fecha < DateTime.Today.AddDays(-DiasManual(cfg)))
                return BadRequest(new { mensaje = $"Solo se admiten marcas manuales de los últimos {DiasManual(cfg)} días." });

            var (empleadoId, sucursalId) = await ExpedienteAsync(cn, d.ExpedienteId);
            // An empleadoId of 0 means the expediente lookup found nothing.
            if (empleadoId == 0)
                return NotFound(new { mensaje = "Empleado no encontrado." });

            var ahora = await AhoraAsync(cn, sucursalId);
            // Allows five minutes of clock skew against the branch's current time: with ahora at
            // 10:00, 10:05 passes and 10:06 is rejected.
            if (fecha > ahora.AddMinutes(5))
                return BadRequest(new { mensaje = $"No se puede registrar una marca a futuro ({fecha:dd/MM/yyyy} a las {fecha:HH:mm})." });

            if (await FueraDeAlcanceAsync(cn, empleadoId))
                return Forbid();

            // The closed-week check uses a range that starts and ends at the single instant being
            // registered.
            if (await CerradoEnRangoAsync(cn, fecha, fecha, sucursalId))
                return SemanaCerrada();

            var baja = await AvisoBajaAsync(cn, empleadoId, fecha, null);
            // Nothing is saved yet. The 409 response asks the client to repeat the same request
            // with ConfirmarBaja set.
            if (baja is not null && !d.ConfirmarBaja)
                return StatusCode(409, new { requiereConfirmar = true, baja = true, mensaje = baja });

            if (baja is not null)
            {
                // Once confirmed, the overlap text is folded into the stored motive and also
                // logged.
                motivo = MotivoConBaja(motivo, baja);
                _log.LogInformation("Asistencia: {Usuario} registró la marca manual {Tipo} {Fecha} del empleado {EmpleadoId} sobre una baja: {Baja}",
                    Usuario, tipo, fecha, empleadoId, baja);
            }

            string estado;
            // Employee requests are always PENDIENTE. Staff entries get a state that depends on
            // the configuration and on whether the context for that day lets this user authorize
            // for the branch.
            if (delEmpleado)
            {
                estado = "PENDIENTE";
            }
            else
            {
                var contexto = await ContextoDiaAsync(cn, fecha.Date, fecha.Date);
                estado = EstadoManual(cfg, PuedeAutorizarManual(contexto, cfg, sucursalId));
            }

            await InsertarManualAsync(cn, empleadoId, fecha, tipo, sucursalId, estado, motivo, Usuario, null);

            return Ok(new
            {
                ok = true,
                estado,
                mensaje = estado == "AUTORIZADA"
                    ? "Marca registrada y autorizada."
                    : delEmpleado
                        ? "Solicitud enviada; queda pendiente de autorización."
                        : "Marca registrada; pendiente de autorización por " + QuienAutorizaTxt(cfg) + "."
            });
        }
        catch (Exception ex)
        {
            // Every exception becomes the same generic 500; the details are kept only in the log.
            _log.LogError(ex, "Asistencia: error al registrar la marca manual.");
            return StatusCode(500, new { mensaje = "Error interno. Inténtalo de nuevo." });
        }
    }

    private async Task<INominaCompanyContext> Empresas()
    {
        // con sesión de colaborador App, la empresa se fija a la suya y no se elige por petición
        if (_empleadoApp > 0) return _nominaApp;
        // The catalog is optional and its ListAsync result is discarded. A failure is logged as a
        // warning and does not stop the context from being returned.
        var catalogo = HttpContext.RequestServices.GetService<INominaEmpresaCatalog>();
        try
        {
            if (catalogo is not null)
                await catalogo.ListAsync(false);
        }
        catch (Exception ex) { _log.LogWarning(ex, "Asistencia: catálogo de empresas no disponible."); }
        return HttpContext.RequestServices.GetService<INominaCompanyContext>()!;
    }

    private async Task<IActionResult> SolicitudAppAsync(string? tipo, DateTime? fechaHora, string? motivo)
    {
        // Only requests with an app employee session get past this check.
        if (_empleadoApp <= 0) return SoloApp();

        tipo = (tipo ?? "").Trim().ToUpperInvariant();
        if (!AsistenciaCalculo.Tipos.Contains(tipo) || fechaHora is null)
            return BadRequest(new { ok = false, mensaje = "Tipo de marca o fecha no válidos." });

        try
        {
            // A non-null result is an already-built refusal and is returned unchanged.
            var tope = await TopePendientesAsync();
            if (tope is not null) return tope;

            using var cn = Db();
            await cn.OpenAsync();
            // The connection here is used only for the duplicate check and is disposed before
            // ManualCoreAsync opens its own.
            if (await ExisteMarcaAsync(cn, _empleadoApp, fechaHora.Value, tipo))
                return BadRequest(new { ok = false, mensaje = $"Ya existe una marca de {TipoTxt(tipo)} a las {fechaHora:HH:mm}." });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Asistencia App: error al validar la solicitud del empleado {EmpleadoId}.", _empleadoApp);
            return StatusCode(500, new { ok = false, mensaje = "Error interno. Inténtalo de nuevo." });
        }

        // Capping at 400 keeps the prefixed motive within ManualCoreAsync's 500 limit: the
        // 24-character "Solicitud desde la App: " plus 400 gives 424.
        var limpio = Limpio(motivo, 400);
        return await ManualCoreAsync(new ManualDto
        {
            ExpedienteId = _empleadoApp,
            Tipo = tipo,
            FechaHora = fechaHora,
            Motivo = "Solicitud desde la App" + (limpio == null ? "" : ": " + limpio),
            // Employee requests stay pending; the overlap text goes into the motive for the authorizer.
            ConfirmarBaja = true
        }, true);
    }

    private async Task<byte[]?> PdfAsync(string html)
    {
        // Returns null when no renderer is registered, in which case the method falls through to
        // null.
        var pdf = HttpContext.RequestServices.GetService<IHtmlToPdf>();
        try
        {
            if (pdf is not null)
                return await pdf.RenderAsync(html, new PdfOpciones
                {
                    Etiqueta = "asistencia",
                    MargenTop = "12mm",
                    MargenBottom = "12mm",
                    MargenLeft = "10mm",
                    MargenRight = "10mm"
                });
        }
        catch (Exception ex) { _log.LogWarning(ex, "Asistencia: no se pudo generar el PDF."); }
        // A null result covers both a missing renderer and a rendering failure.
        return null;
    }
}
