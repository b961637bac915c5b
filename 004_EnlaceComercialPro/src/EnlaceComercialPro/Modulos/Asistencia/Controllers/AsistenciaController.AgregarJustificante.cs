/*
 * Handles three attendance endpoints, each acting for a signed-in user recorded through Usuario.
 * The justification and detail endpoints open their own connection from Db(), check that the Fondo
 * table exists, and check the caller's scope before reading or writing. AgregarJustificante
 * validates the request, resolves the expediente to its code and fund, and rejects non-working or
 * closed days. It then fills the day's context with pending justifications and stores, marks
 * unpaid or clears the decision. DesactivarWhatsApp empties the relay directory and switches the
 * relay off, and DetalleExpediente returns rest-day mode, shift and 31 days of detail; failures
 * are logged and answered with a generic 500.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using System;
using System.Linq;
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    /// <summary>Fondo de Nómina · Asistencia del personal.</summary>
    public partial class AsistenciaController : ControllerBase
    {
        /// <summary>Registra o reabre el justificante de ausencia / incidencia de un día.</summary>
        [HttpPost("justificantes")]
        public async Task<IActionResult> AgregarJustificante([FromBody] ChecoJustDto d)
        {
            // Normalised before the null check so that a null body or decision becomes "", for
            // example " sin_pago " becomes "SIN_PAGO".
            var d2 = (d?.Decision ?? "").Trim().ToUpperInvariant();
            if (d is null || d.ExpedienteId <= 0 || d.Fecha is null)
                return BadRequest(new { mensaje = "Faltan datos del justificante o la decisión es inválida." });
            // An empty decision means reopen; any value other than the two named decisions is
            // rejected.
            if (d2 is not ("" or "JUSTIFICAR" or "SIN_PAGO"))
                return BadRequest(new { mensaje = "Faltan datos del justificante o la decisión es inválida." });
            // Un día futuro todavía puede checar: no se justifica.
            var hoyD = DateTime.Now.Date;
            // Only dates are compared, so any time today is accepted and tomorrow gets a 400.
            var dDia = d.Fecha.Value.Date;
            if (dDia > hoyD) return BadRequest(new { mensaje = "No se justifica un día futuro." });
            try
            {
                await using var cn = Db();
                await cn.OpenAsync();
                // Without the Fondo table the request stops here with the SinTabla response.
                if (!await TablaExisteAsync(cn)) return SinTabla();
                // A code of 0 means the expediente was not found; idFondo drives the working-day
                // and closed-week checks below.
                var (iCodigo, idFondo) = await ExpedienteEmpleadoAsync(cn, d.ExpedienteId);
                if (iCodigo == 0) return NotFound(new { mensaje = "Expediente no encontrado." });
                // Scope is checked against the resolved code, not the incoming expediente id.
                if (await FueraDeAlcanceAsync(cn, iCodigo)) return Forbid();

                // The context covers a one-day range, dDia to dDia.
                var diaCtx = await ContextoDiaAsync(cn, dDia, dDia);
                // Un día no laborable (descanso / MIT) no requiere justificante.
                if (!diaCtx.EsLaborable(idFondo)) return StatusCode(403, new { mensaje = "El día no es laborable (descanso / MIT): no requiere justificante." });
                // A closed week blocks every decision, including reopening.
                if (await CerradoEnRangoAsync(cn, dDia, dDia, idFondo)) return SemanaCerrada();

                // Must run before the Find below, because it adds that day's justifications to
                // diaCtx.
                await AgregarDeBritevexAsync(cn, diaCtx, dDia, dDia);
                // A null result means the day has no open absence or incident: reopening still
                // proceeds, but JUSTIFICAR and SIN_PAGO need its Tipo and are refused.
                var just = diaCtx.Justificantes.Find(j => j.Fecha == dDia);
                if (d2 == "") await Datos.JustificantesDatos.QuitarDecisionAsync(cn, iCodigo, dDia);
                else if (just is null) return BadRequest(new { mensaje = "La ausencia de este día ya se checó: no se puede reabrir a Justificar/Sin pago." });
                else await Datos.JustificantesDatos.GuardarDecisionAsync(cn, iCodigo, dDia, d2, just.Tipo, Usuario);

                // solo registra y devuelve la decisión — el pago lo recalcula Nóminas.
                _log.LogInformation("Asistencia · justificante exp {E} {F}: {D} por {U}", iCodigo, dDia, d2 == "" ? "reabierto" : d2, Usuario);
                // An Id of -1 marks an absence already recorded by the checker; unpaid days show
                // the type's label from TiposJustificante, falling back to the raw Tipo code.
                string msg = (d2 == "JUSTIFICAR")
                    ? "Día justificado" + (just?.Id == IdOrigenBritevex ? " (ausente ya registrado en checador)" : "")
                    : (d2 == "SIN_PAGO")
                        ? "Día registrado Sin pago: "
                            + (just is null ? "incidencia" : AsistenciaCalculo.TiposJustificante.GetValueOrDefault(just.Tipo, just.Tipo).ToLowerInvariant())
                            + ". Recalcula Nóminas o Checador para refrescar (verde = justificante, rojo = Sin pago)."
                        : "Justificante reabierto. El día queda sin vínculo con un justificante (ausencia o incidencia); recalcula Nóminas o Checador para reflejarlo.";
                // Only the decision is stored; the response tells the user to recalculate to see
                // its effect.
                return Ok(new { ok = true, mensaje = msg });
            }
            catch (Exception ex)
            {
                // d is non-null here, because a null body returned before the try.
                _log.LogError(ex, "Asistencia · justificante exp {E}", d.ExpedienteId);
                return StatusCode(500, new { mensaje = "No se pudo completar la operación." });
            }
        }

        /// <summary>Apaga el bot de WhatsApp (relay) cuando está en uso. Solo admin de Asistencia.</summary>
        [HttpPost("whatsapp/desactivar")]
        public async Task<IActionResult> DesactivarWhatsApp()
        {
            // Every other caller gets 403 before the relay is touched.
            if (!EsAdminAsist()) return StatusCode(403, new { mensaje = "Solo el Administrador de Asistencia." });
            var relay = HttpContext.RequestServices.GetService<IWhatsAppRelay>();
            // A missing or idle relay is reported as success, so repeated calls are harmless.
            if (relay is null || !relay.EnUso) return Ok(new { ok = true, mensaje = "WhatsApp ya estaba desactivado." });
            // The directory is emptied before the relay is switched off.
            await relay.DirectorioAsync(Array.Empty<string>());
            relay.Desactivar();
            _log.LogInformation("Asistencia · WhatsApp desactivado por {U}", Usuario);
            return Ok(new { ok = true, mensaje = "WhatsApp desactivado. Activa otra vez en Ver para alertar a Grupo Ejemplo." });
        }

        [HttpGet("detalle-expediente/{expedienteId}")]
        public async Task<IActionResult> DetalleExpediente(int expedienteId)
        {
            try
            {
                await using var cn = Db();
                await cn.OpenAsync();
                // Sin la tabla del Fondo no hay detalle disponible.
                if (!await TablaExisteAsync(cn)) return Ok(new { disponible = false });
                if (await FueraDeAlcanceAsync(cn, expedienteId)) return Forbid();
                // Besides the code, returns the shift keys and the expediente's own rest pattern
                // and its start date.
                var (iCodigo, iFc, hcFc, rpat, rich) = await AsistenciaCalculo.ExpedienteAsync(cn, expedienteId);
                if (iCodigo == 0) return NotFound(new { mensaje = "Expediente no encontrado." });
                var hoy = DateTime.Now.Date;
                var turno = await AsistenciaCalculo.TurnoAsync(cn, iFc, hcFc);
                // Resolves the shift over the next 30 days from today.
                var t = await AsistenciaDescanso.AplicarAsync(cn, turno, expedienteId, hoy, hoy.AddDays(30));
                var rolSolo = new RolDescanso { Patron = rpat, Inicio = rich };
                // días con cambio temporal — un día bajo un turno temporal no es día sucio.
                var cambios = await AsistenciaCalculo.TurnosTemporalesAsync(cn, expedienteId, hoy.AddDays(100));
                var fechasCambio = cambios.Select(c => ((DateTime)c.Fecha).Date).ToHashSet();
                // Goes forward from today for 31 days, so today, tomorrow, and so on up to
                // today plus 30.
                var dias = Enumerable.Range(0, 31).Select(i => hoy.AddDays(i))
                    .Select(x => AsistenciaCalculo.DetalleDia(x, t, rolSolo, fechasCambio.Contains(x.Date)));
                // inicio is formatted as yyyy-MM-dd, or null when there is no start date.
                return Ok(new { disponible = true, modo = ModoDescanso(rpat, rich), patron = rpat,
                    inicio = rich?.ToString("yyyy-MM-dd"), turno = turno?.Nombre, turnoDias = turno?.Dias, proximos = dias, cambios });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Asistencia · detalle exp {E}", expedienteId);
                return StatusCode(500, new { mensaje = "No se pudo completar la operación." });
            }
        }
    }
}
