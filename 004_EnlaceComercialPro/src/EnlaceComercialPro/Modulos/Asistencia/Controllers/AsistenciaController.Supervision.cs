/*
 * Handles supervisor actions on attendance: resolving shift-swap requests, reviewing flagged days,
 * and building a multi-week summary. PermutaResolver validates the body, opens a connection and
 * passes the work to ResolverPermutaAsync. It then maps the returned status code and message to an
 * HTTP response. ResolverPermutaAsync checks the swap's state and whether its days are still
 * editable. On approval it plans the swap first, then marks the request and saves the days inside
 * one transaction. Revisar runs scope, WhatsApp and closed-week checks before updating, and
 * ResumenRangoAsync folds weekly calculations into one dictionary.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        /// Aprueba o rechaza una permuta de turno pendiente y mapea el resultado a la respuesta HTTP.
        [HttpPost("permutas/resolver")]
        public async Task<IActionResult> PermutaResolver([FromBody] PermutaAccionDto? d)
        {
            // A zero or negative Id is rejected before any database work is done.
            if (d is null || d.Id <= 0) return BadRequest(new { mensaje = "Datos incompletos" });
            // A rejection needs a note that is still non-null after Limpio. An approval can go
            // without one.
            if (!d.Aprobar && Limpio(d.Nota) is null)
                return BadRequest(new { mensaje = "Indica el motivo del rechazo" });
            try
            {
                // The connection is disposed when the try block ends, whichever response is
                // returned.
                using var db = Db();
                await db.OpenAsync();
                var (res, msg) = await ResolverPermutaAsync(db, d.Id, d.Aprobar, d.Nota);
                // Any other code, which from ResolverPermutaAsync can only be 400, becomes a
                // BadRequest carrying the same message.
                return res switch
                {
                    StatusCodes.Status200OK => Ok(new { ok = true, mensaje = msg }),
                    StatusCodes.Status409Conflict => StatusCode(StatusCodes.Status409Conflict, new { mensaje = msg }),
                    StatusCodes.Status404NotFound => NotFound(new { mensaje = msg }),
                    _ => BadRequest(new { mensaje = msg }),
                };
            }
            catch (Exception ex)
            {
                // Every exception is logged with its detail, but the client only gets a generic
                // 500 message.
                _log.LogError(ex, "Asistencia permuta resolver");
                return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = "Error SQL" });
            }
        }

        /// Núcleo de la resolución de una permuta. Devuelve el código HTTP y el mensaje.
        /// Al rechazar solo marca la solicitud; al aprobar planifica el intercambio y,
        /// dentro de una transacción, marca la solicitud y guarda los días permutados.
        [NonAction]
        public async Task<(int status, string msg)> ResolverPermutaAsync(SqlConnection db, int id, bool aprobar, string? nota)
        {
            var (permutaId, solicitanteId, destinoId, fechaSolicitante, fechaDestino, centroId, estado) =
                await AsistenciaPermutaAplicador.LeerYBloquearAsync(db, id);
            // A permutaId of 0 coming back from the read is treated as not found.
            if (permutaId == 0) return (StatusCodes.Status404NotFound, "Permuta no encontrada");
            // Only the state "Pendiente" can go on, so a repeated request for a resolved swap gets
            // a 400.
            if (!string.Equals(estado, "Pendiente", StringComparison.OrdinalIgnoreCase))
                return (StatusCodes.Status400BadRequest, "Esta permuta ya fue resuelta");
            // The context covers both swap dates and is checked before the approve/reject branch.
            // Because of this, a rejection is also blocked with 409 once the days are no longer
            // editable.
            var ctx = await ContextoDiaAsync(db, fechaSolicitante, fechaDestino);
            if (!ctx.EsEditable(centroId))
                return (StatusCodes.Status409Conflict, "Los días de la permuta ya no se pueden modificar");
            if (!aprobar)
            {
                // A rejection passes a null transaction, and its affected-row count is not
                // checked.
                await AsistenciaPermutaAplicador.MarcarResueltaAsync(db, id, false, Usuario, Limpio(nota), null);
                return (StatusCodes.Status200OK, "Permuta rechazada");
            }
            // The plan is built before the transaction opens, so a planning error returns 400 with
            // nothing to roll back.
            var (error, dias, sol, dst) = await PlanPermutaAsync(db, solicitanteId, destinoId, fechaSolicitante, fechaDestino, permutaId);
            if (error is not null)
                return (StatusCodes.Status400BadRequest, error);
            using var tr = db.BeginTransaction();
            // Zero affected rows is read as "already resolved". The rollback then leaves the days
            // unsaved.
            var n = await AsistenciaPermutaAplicador.MarcarResueltaAsync(db, id, true, Usuario, Limpio(nota), tr);
            if (n == 0)
            {
                tr.Rollback();
                return (StatusCodes.Status400BadRequest, "Esta permuta ya fue resuelta");
            }
            // If this throws, tr is disposed without Commit, and the uncommitted status change is
            // rolled back together with the days.
            await GuardarDiasPermutaAsync(db, tr, id, sol, dst, dias);
            tr.Commit();
            return (StatusCodes.Status200OK,
                "Permuta aprobada. Se van a notificar ambos colaboradores a fin de ejecutar el cambio");
        }

        /// El supervisor revisa un día de horas extra/no laboral (aprueba o devuelve para corrección).
        [HttpPost("revisar")]
        public async Task<IActionResult> Revisar([FromBody] RevisarDto? d)
        {
            if (d is null || d.Id <= 0) return BadRequest(new { mensaje = "Datos incompletos" });
            try
            {
                using var db = Db();
                await db.OpenAsync();
                var row = await AsistenciaRevisiones.LeerAsync(db, d.Id);
                if (row is null) return NotFound(new { mensaje = "Revisión no encontrada" });
                // Alcance por rol: un líder no revisa el día de alguien de otro centro.
                if (await FueraDeAlcanceAsync(db, row.ExpedienteId)) return Forbid();
                // Los días capturados por WhatsApp pasan por la regla de revisión manual.
                if (row.Canal == nameof(HojaFuente.WhatsApp))
                {
                    // Manual-review rules are judged against today's context, not against the date
                    // of the reviewed row.
                    var ctxDia = await ContextoDiaAsync(db, Hoy(), Hoy());
                    // A non-null message means the reviewer is blocked, and it is returned as a
                    // 409.
                    var m = NoPuedeRevisarManual(ctxDia, await CfgManualAsync(db), row.CentroTrabajoId, row.Usuario);
                    if (m is not null) return StatusCode(StatusCodes.Status409Conflict, new { mensaje = m });
                }
                // Semana inmutable: si cae de lleno en una semana cerrada, no se revisa desde la aplicación.
                if (await CerradoEnRangoAsync(db, row.FechaHora, row.FechaHora, row.CentroTrabajoId)) return SemanaCerrada();
                // n is the affected-row count, and 0 produces the "No se pudo actualizar" 400.
                var n = await AsistenciaRevisiones.RevisarAsync(db, d.Id, d.Aceptar, Usuario, Limpio(d.Nota));
                // Solo se registran en el log las revisiones de días capturados por WhatsApp.
                if (n > 0 && row.Canal == nameof(HojaFuente.WhatsApp))
                {
                    _log.LogInformation("Revisión WhatsApp: {Usuario} {Accion} la revisión {Id} de {Capturista}", Usuario, d.Aceptar ? "aprobó" : "devolvió", d.Id, row.Usuario);
                }
                return n != 0 ? Ok(new { ok = true, mensaje = d.Aceptar ? "Revisión aprobada" : "Devuelto para corrección" })
                              : BadRequest(new { mensaje = "No se pudo actualizar" });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Asistencia revisar");
                return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = "Error SQL" });
            }
        }

        /// Resumen agregado del rango [d0, d1], acumulado bloque semanal a bloque semanal
        /// desde el cálculo semanal. Devuelve las filas ordenadas por centro y nombre y
        /// los bloqueos encontrados, sin repetir.
        private async Task<(List<ResumenFila> filas, List<string> bloqueos)> ResumenRangoAsync(SqlConnection db, DateTime d0, DateTime d1, int? centro)
        {
            // The integer key lets Acumular combine rows for the same key that come from different
            // weekly blocks.
            var porClave = new Dictionary<int, ResumenFila>();
            var bloqueos = new List<string>();
            // Each weekly block is calculated on its own by CalcularRangoAsync, and the results
            // are merged here.
            foreach (var (r0, r1) in BloquesSemana(d0, d1))
            {
                var s = await CalcularRangoAsync(db, r0, r1, centro);
                Acumular(porClave, s.Filas);
                bloqueos.AddRange(s.Bloqueos);
            }
            var filas = porClave.Values
                .OrderBy(x => x.Centro)
                .ThenBy(x => x.Nombre)
                .ToList();
            // Distinct drops a block message that several weeks reported, and rows come out
            // ordered by Centro, then Nombre.
            return (filas, bloqueos.Distinct().ToList());
        }
    }
}
