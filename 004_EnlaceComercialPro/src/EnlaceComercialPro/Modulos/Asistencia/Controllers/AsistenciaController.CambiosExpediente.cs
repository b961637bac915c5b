/*
 * Handles three attendance actions for one employee record: changing a shift, marking a single day
 * as a workday or rest day, and cancelling an incident. Each public endpoint opens its own
 * connection, confirms that its tables exist, loads the record, and checks permissions and closed
 * weeks before it writes anything. The private shift helper works inside a transaction that the
 * caller supplies, so every history row it writes commits or rolls back together with the
 * employee's shift update.
 */
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Data;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        /// <summary>
        /// Aplica un cambio de turno. Con historial, registra el tramo del turno anterior
        /// (si aún no hay historial) y el cambio a partir de <paramref name="desde"/>.
        /// Devuelve <c>false</c> cuando no hay nada que cambiar.
        /// </summary>
        private async Task<bool> AplicarTurnoAsync(SqlConnection db, IDbTransaction tx, int expId, int? turnoActual, int? turno,
            DateTime desde, DateTime? fechaIngreso, string motivo, bool conHist)
        {
            if (conHist)
            {
                var historial = await HistorialTurnosAsync(db, expId, tx);
                // The current segment is the last history entry that starts on or before desde; an
                // Id of 0 means no entry matched.
                var vigente = historial.LastOrDefault(h => h.Desde <= desde);
                var posteriores = historial.Any(h => h.Desde > desde);
                // The call is a no-op only when the matching segment already has the requested
                // shift and nothing is scheduled after desde. If later entries exist, the change
                // is still recorded.
                if (vigente.Id != 0 && vigente.Turno == turno && !posteriores)
                {
                    return false;
                }
                if (historial.Count == 0 && turnoActual == turno)
                {
                    return false;
                }
                // With no history, the shift held so far is first saved as its own segment, so the
                // record keeps what applied before the change.
                if (historial.Count == 0)
                {
                    // Uses the hire date, or a fixed early date when there is none. For example,
                    // if desde is the 15th, the earlier segment runs up to the 14th.
                    var inicio = (fechaIngreso ?? new DateTime(2000, 1, 1)).Date;
                    // If the start date is on or after desde, there is no earlier period to
                    // record.
                    if (inicio < desde)
                    {
                        await InsertarTramoTurnoAsync(db, expId, turnoActual, inicio, desde.AddDays(-1), tx);
                    }
                }
                await RegistrarCambioTurnoAsync(db, expId, desde, turno, motivo.Length == 0 ? null : motivo, Usuario, tx);
            }
            else if (turnoActual == turno)
            {
                return false;
            }
            // Both paths end by updating the employee's current shift, so the record and the
            // history stay in step.
            await ActualizarTurnoEmpleadoAsync(db, expId, turno, Usuario, tx);
            return true;
        }

        /// <summary>
        /// Marca un día concreto del empleado como laborable o como descanso.
        /// </summary>
        [HttpPost("{expedienteId:int}/descanso")]
        public async Task<IActionResult> CambioDescanso(int expedienteId, [FromBody] CambioDescansoDto? d)
        {
            if (d == null || !d.Fecha.HasValue)
            {
                return BadRequest(new { mensaje = "Indique la fecha." });
            }
            var fecha = d.Fecha.Value.Date;
            // Accepts only dates within 366 days before or after today.
            if (fecha < DateTime.Today.AddDays(-366) || fecha > DateTime.Today.AddDays(366))
            {
                return BadRequest(new { mensaje = "La fecha está fuera del rango permitido." });
            }
            // An empty or whitespace motive becomes empty here and is stored as null below. Longer
            // text is cut to 200 characters rather than rejected.
            var motivo = (d.Motivo ?? "").Trim();
            if (motivo.Length > 200)
            {
                motivo = motivo.Substring(0, 200);
            }
            try
            {
                using var db = Db();
                await db.OpenAsync();
                if (!await TablaCambiosDescansoAsync(db))
                {
                    return SinTabla();
                }
                // Missing records return 404 before the scope check, which returns Forbid.
                var empleado = await DatosExpedienteAsync(db, expedienteId);
                if (empleado.Id == 0)
                {
                    return NotFound(new { mensaje = "Empleado no encontrado." });
                }
                if (await FueraDeAlcanceAsync(db, expedienteId))
                {
                    return Forbid();
                }
                // The closed-period check covers only this one day.
                if (await CerradoEnRangoAsync(db, fecha, fecha, empleado.EmpresaId))
                {
                    return SemanaCerrada();
                }
                // Labora true marks the day as a workday and false marks it as a rest day.
                await GuardarCambioDescansoAsync(db, expedienteId, fecha, d.Labora, motivo.Length == 0 ? null : motivo, Usuario);
                var msg = !d.Labora
                    ? $"El día {fecha:dd/MM/yyyy} queda como descanso."
                    : $"El día {fecha:dd/MM/yyyy} queda como laborable.";
                return Ok(new { ok = true, mensaje = msg });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error registrando el cambio de descanso del expediente {Exp}.", expedienteId);
                return StatusCode(500, new { mensaje = "Error al procesar la solicitud." });
            }
        }

        /// <summary>
        /// Cancela una incidencia y, si ya estaba aplicada en la nómina, revierte el movimiento vinculado.
        /// </summary>
        [HttpPost("incidencias/{id:int}/cancelar")]
        public async Task<IActionResult> Cancelar(int id, [FromBody] ResolverDto? d)
        {
            try
            {
                using var db = Db();
                await db.OpenAsync();
                if (!await TablasIncidenciasAsync(db))
                {
                    return SinTabla();
                }
                var solicitud = await SolicitudIncidenciaAsync(db, id);
                if (solicitud.Id == 0)
                {
                    return NotFound(new { mensaje = "Incidencia no encontrada." });
                }
                var estado = solicitud.Estado;
                // Cancelled and rejected incidents are final and cannot be cancelled again.
                if (estado == "Cancelada" || estado == "Rechazada")
                {
                    return BadRequest(new { mensaje = "La incidencia ya fue cancelada o rechazada." });
                }
                // The closed-week check covers the incident's whole date range.
                if (await CerradoEnRangoAsync(db, solicitud.Desde, solicitud.Hasta, solicitud.EmpresaId))
                {
                    return SemanaCerrada();
                }
                var contexto = await ContextoDiaAsync(db, solicitud.Desde, solicitud.Desde);
                // A requester may cancel their own pending incident; the name match ignores case.
                // In any other case, the user needs authorising rights for the incident's company.
                if (!(solicitud.Estado == "Pendiente" && string.Equals(solicitud.Solicitante, Usuario, StringComparison.OrdinalIgnoreCase))
                    && !contexto.PuedeAutorizar(solicitud.EmpresaId))
                {
                    return StatusCode(403, new { mensaje = "No tiene autorización para cancelar esta incidencia." });
                }
                string? aviso = null;
                if (await TablaVinculoNominaAsync(db))
                {
                    var vinculo = await VinculoNominaAsync(db, id);
                    // Only a linked movement that is already applied is reversed. A null Aplicado
                    // counts as not applied.
                    if (vinculo.MovimientoId is int movimientoId && vinculo.Aplicado.GetValueOrDefault())
                    {
                        var nomina = await NominaAsync();
                        // The reversal needs the active payroll connection to point at the same
                        // database that the link recorded.
                        if (nomina == null || !nomina.Resolved || !string.Equals(nomina.Db, vinculo.Base, StringComparison.OrdinalIgnoreCase))
                        {
                            return BadRequest(new { mensaje = "La incidencia ya se aplicó en la nómina de " + vinculo.Base + "; cámbiese a esa empresa para cancelarla." });
                        }
                        // If the deletion fails, the request returns before the link is removed or
                        // the incident is cancelled.
                        if (!await EliminarMovimientoNominaAsync(nomina.ConnectionString, movimientoId))
                        {
                            return BadRequest(new { mensaje = "No se pudo revertir el movimiento en la nómina." });
                        }
                        await DesvincularNominaAsync(db, id);
                        aviso = " Se revirtió el movimiento en la nómina.";
                    }
                    else if (vinculo.MovimientoId.HasValue)
                    {
                        // A link that was never applied is left in place and only noted in the
                        // reply.
                        aviso = " El movimiento vinculado no se había aplicado en la nómina.";
                    }
                }
                // The note is passed through Limpio with a limit of 500. When that yields null, a
                // default text is stored.
                await CancelarIncidenciaAsync(db, id, Usuario, Limpio(d?.Nota, 500) ?? "Sin observaciones.");
                // aviso starts with a space so that it can be appended directly to the message.
                return Ok(new { ok = true, mensaje = "Incidencia cancelada." + aviso });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error cancelando la incidencia {Id}.", id);
                return StatusCode(500, new { mensaje = "Error al procesar la solicitud." });
            }
        }
    }
}
