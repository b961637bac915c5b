/*
 * Handles two HR actions on the attendance controller. A holiday request is checked for a date and
 * a trimmed name, refused when saving or deleting a day already reported on paper for that year, then passed
 * to RhAsistencia to be added or deleted. A closing decision checks the state and note, opens a
 * connection, and confirms the signature table exists. It then loads the closing, checks that the
 * person belongs to it and is within the caller's scope, and approves or returns it. Both actions
 * log failures and answer 500 with a generic message.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using System.Text.Json;
using static EnlaceComercialPro.Modulos.Plataforma.Servicios.RhClima;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{

    public partial class AsistenciaController : ControllerBase
    {
        //  -  -  FESTIVOS ------------------------------------
        /// <summary>Crea o elimina un festivo del catálogo.</summary>
        [HttpPost("festivo")]
        public async Task<IActionResult> GuardarFestivo([FromBody] FestivoDto d)
        {
            if (d == null || !d.Fecha.HasValue)
                return BadRequest(new { mensaje = "Falta la fecha." });

            // Dropping the time part lets a posted 10:30 on a day match that day's key in the
            // reported-holiday lookup.
            var fecha = d.Fecha.Value.Date;
            var nombre = Limpio(d.Nombre, 120);
            // The name is required only when saving, so a deletion can send just the date.
            if (!d.Eliminar && nombre == null)
                return BadRequest(new { mensaje = "El nombre del festivo es obligatorio." });

            // No re-registrar ni eliminar un festivo ya firmado en un periodo cerrado
            // en papel: invalidaria los partes que incluyen ese dia.
            if (FestivosReportado(fecha.Year).ContainsKey(fecha))
                return BadRequest(new { mensaje = "Ese día está ya firmado en papel como festivo: no se puede modificar." });

            try
            {
                using var cn = Db();
                if (d.Eliminar)
                    await RhAsistencia.EliminarFestivoAsync(cn, fecha);
                else
                    await RhAsistencia.GuardarFestivoAsync(cn, fecha, nombre!, Usuario);
                return Ok(new { ok = true, mensaje = d.Eliminar ? "Festivo eliminado." : "Festivo guardado." });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "[asistencia] GuardarFestivo");
                return StatusCode(500, new { mensaje = "No se pudo registrar la decisión." });
            }
        }

        // -----  -  CIERRE UNIFICADO DE HORAS  ----------
        /// <summary>
        /// Aprueba o devuelve, por usuario, el cierre semanal de horas. Aprobar =
        /// revisar y dar por valido con permiso de modulo; devolver exige motivo.
        /// </summary>
        [HttpPost("cierre-decision")]
        public async Task<IActionResult> CierreDecision(int id, [FromBody] FirmaDto d)
        {
            // A null body becomes an empty state that the check below rejects, and " aprobado "
            // becomes "APROBADO".
            string e = (d?.Estado ?? "").Trim().ToUpperInvariant();
            if (d == null || d.ExpedienteId <= 0
                || (e != "ESTADO_ALTERNATIVO" && e != "DEVUELTO" && e != "APROBADO"))
                return BadRequest(new { mensaje = "Indica el usuario y la decisión correctos." });
            string? nota = Limpio(d.Nota, 300);
            // Only DEVUELTO demands a note, and Limpio caps it at 300 characters.
            if (e == "DEVUELTO" && nota == null)
                return BadRequest(new { mensaje = "Para devolver el cierre hace falta indicar el motivo." });
            try
            {
                using var cn = Db();
                await cn.OpenAsync();
                // When the signature table is missing, this answers through SinTabla before any
                // closing is read.
                if (!await TablaFirmaAsync(cn)) return SinTabla();
                // A non-null err is an error response returned unchanged, and sem supplies the
                // closing's rows for the membership check.
                var (_, sem, err) = await CierreParaFirmaAsync(cn, id);
                if (err != null) return err;
                if (!sem.Filas.Any(f => f.ExpedienteId == d.ExpedienteId))
                    return BadRequest(new { mensaje = "El usuario no está en el cierre." });
                // Scope is checked only after membership, so an absent person gets 400 rather than
                // 403.
                if (await FueraDeAlcanceAsync(cn, d.ExpedienteId)) return Forbid();

                // Every accepted state except APROBADO, including ESTADO_ALTERNATIVO, goes to
                // DevolverCierreAsync with that state, the note and the user.
                if (e == "APROBADO") await RhAsistencia.AprobarCierreAsync(cn, id, d.ExpedienteId);
                else await RhAsistencia.DevolverCierreAsync(cn, id, d.ExpedienteId, e, nota, Usuario);
                return Ok(new { ok = true });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "[cierre-horas] {Id}", id);
                return StatusCode(500, new { mensaje = "No se pudo registrar la decisión." });
            }
        }
    }
}
