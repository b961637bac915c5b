/*
 * Handles attendance actions for the employee app and for staff. An employee cancels their own
 * justification request: ownership and pending state are checked on one connection, and
 * CancelarJustificante then does the cancellation. Staff resolve a shift swap only if it is still
 * open, its center is in their day context and its range is not closed. The write happens inside
 * one transaction. CentroEmpresaPermitidaAsync returns null when a center is allowed, or else the
 * error response to send.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        // -------------------- Solicitud de justificante (App Empleado) --------------------

        /// <summary>
        /// El empleado cancela una solicitud propia que sigue pendiente y que él mismo capturó.
        /// </summary>
        [HttpPost("justificantes/mios/{id:int}/cancelar")]
        public async Task<IActionResult> CancelarMiJustificante(int id)
        {
            // Any value of zero or less means the caller is not an app employee, so no lookup is
            // attempted.
            if (_empleadoApp <= 0) return SoloApp();
            try
            {
                using (var db = Db())
                {
                    await db.OpenAsync();
                    if (!await TablasIncidenciasAsync(db)) return SinTabla();

                    JustRow? fila = await LeerJustificanteAsync(db, id);
                    var info = await ExpedienteInfoAsync(db, id);
                    // A request owned by another employee gets the same 404 as a missing one, so
                    // callers cannot tell the two apart.
                    if (fila == null || fila.ExpedienteId != _empleadoApp || info.Item1 == 0)
                        return NotFound(new { ok = false, mensaje = "No encontrada." });
                    // Besides being pending, the request must have been captured by the current
                    // user. The name match ignores case.
                    if (info.Item2 != "pendiente" || !string.Equals(info.Item4, Usuario, StringComparison.OrdinalIgnoreCase))
                        return BadRequest(new { ok = false, mensaje = "Sólo puedes cancelar tus solicitudes pendientes." });
                }

                // The connection is disposed before this call, so the cancellation does not share
                // it. The fixed note marks the cancellation as made by the employee.
                return await CancelarJustificante(id, new ResolverDto { Nota = "Cancelada por el empleado." });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error en 'CancelarMiJustificante' (id={Id})", id);
                return StatusCode(500, new { ok = false, mensaje = Msg });
            }
        }

        // -------------------- Permutas de turno --------------------

        /// <summary>
        /// Resuelve una permuta de turno vigente, siempre que el centro esté al alcance del
        /// usuario y el periodo de nómina no esté cerrado.
        /// </summary>
        [HttpPost("permutas/resolver")]
        public async Task<IActionResult> ResolverPermuta([FromBody] PermutaAccionDto d)
        {
            if (d == null || d.Id <= 0)
                return BadRequest(new { mensaje = "Solicitud inválida." });
            try
            {
                using var db = Db();
                await db.OpenAsync();

                var permuta = await LeerPermutaAsync(db, d.Id);
                // An Item1 of zero is how the lookup reports a missing swap.
                if (permuta.Item1 == 0)
                    return NotFound(new { mensaje = "Permuta no encontrada." });

                var estado = permuta.Item7;
                // Only "pendiente" and "aceptada" count as open. Any other state is treated as
                // already resolved.
                var vigente = estado == "pendiente" || estado == "aceptada";
                if (!vigente)
                    return BadRequest(new { mensaje = "La permuta ya fue resuelta." });

                var contexto = await ContextoDiaAsync(db, permuta.Item4, permuta.Item5);
                if (!contexto.PermiteCentro(permuta.Item6))
                    return StatusCode(403, new { mensaje = "Registro fuera de tu alcance de asistencia." });

                // Uses the same Item4–Item5 range and Item6 center as the scope check.
                if (await CerradoEnRangoAsync(db, permuta.Item4, permuta.Item5, permuta.Item6))
                    return SemanaCerrada();

                // If the save throws, the commit is skipped and disposing the transaction rolls
                // the write back.
                using var tx = db.BeginTransaction();
                // A null note is stored as an empty string.
                await GuardarResolucionPermutaAsync(db, tx, d.Id, Usuario, Limpio(d.Nota, 500) ?? "");
                tx.Commit();
                return Ok(new { ok = true, mensaje = "Permuta resuelta." });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error en 'ResolverPermuta'");
                return StatusCode(500, new { mensaje = Msg });
            }
        }

        // -------------------- Helpers --------------------

        private async Task<IActionResult?> CentroEmpresaPermitidaAsync(SqlConnection db, int centroId)
        {
            if (centroId <= 0)
                return BadRequest(new { mensaje = "Centro inválido." });

            if (!await CentroEnEmpresaAsync(db, centroId))
                return BadRequest(new { mensaje = "El centro indicado no pertenece a la empresa activa." });

            var alcance = await AlcanceAsync(db);
            // A null scope means no center restriction. Otherwise a center outside the list gets
            // Forbid, and null tells the caller to proceed.
            return alcance is not null && !alcance.Contains(centroId) ? Forbid() : null;
        }
    }
}
