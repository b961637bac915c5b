/*
 * Swaps the schedules of two employees over a date range, either as a read-only preview or as a
 * saved record. The plan comes from PlanPermutaAsync. With SoloRevisar set, the method returns the
 * preview without writing anything. Otherwise it opens a transaction, takes the lock and checks
 * for overlaps before inserting, so two concurrent requests cannot both pass the check.
 */
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        // Intercambia la jornada de dos expedientes en un rango de fechas.
        // Con SoloRevisar sólo devuelve la vista previa de los días.
        [HttpPost("permutas")]
        public async Task<IActionResult> Permutar([FromBody] PermutaDto d)
        {
            if (d == null || !d.Desde.HasValue)
                return BadRequest(new { mensaje = "Indica la fecha de inicio de la permuta." });

            var desde = d.Desde.Value.Date;
            // If Hasta is missing the range collapses to the single day Desde, e.g. Desde
            // 2024-03-04 alone gives 2024-03-04..2024-03-04.
            var hasta = (d.Hasta ?? d.Desde).Value.Date;
            var motivo = Limpio(d.Motivo, 500);

            try
            {
                using var cn = Db();
                await cn.OpenAsync();
                if (!await TablasAsistenciaAsync(cn))
                    return SinTabla();

                var (error, dias, empA, empB) = await PlanPermutaAsync(cn, d.ExpedienteA, d.ExpedienteB, desde, hasta, null);
                if (error != null)
                    return BadRequest(new { mensaje = error });

                // The preview crosses the schedules: a shows B's schedule (TB) and b shows A's
                // (TA), while aNormal/bNormal keep each one's own for comparison.
                var vista = dias.Select(x => new
                {
                    fecha = x.Fecha.ToString("yyyy-MM-dd"),
                    a = Hor(x.TB),
                    b = Hor(x.TA),
                    aNormal = Hor(x.TA),
                    bNormal = Hor(x.TB)
                });

                var ctx = await ContextoDiaAsync(cn, desde, hasta);
                var autoriza = ctx.Autoriza(empA.CentroTrabajoId);

                // The preview returns before the reason check, so a reason is only demanded when
                // saving.
                if (d.SoloRevisar)
                    return Ok(new { ok = true, nombreA = empA.Nombre, nombreB = empB.Nombre, autoriza, dias = vista });

                if (motivo == null)
                    return BadRequest(new { mensaje = "El motivo es obligatorio." });

                using var tx = cn.BeginTransaction();

                // A negative result means the named lock was not obtained within 5000, so nothing
                // is written.
                if (await CandadoPermutaAsync(cn, tx, "asistencia_permuta", AppLockTimeout) < 0)
                {
                    tx.Rollback();
                    return Conflict(new { mensaje = "Otra permuta se está registrando; intenta de nuevo." });
                }

                if (await PermutaTraslapadaAsync(cn, tx, empA.Id, empB.Id, desde, hasta))
                {
                    tx.Rollback();
                    return BadRequest(new { mensaje = "Ya existe una permuta en ese rango para alguno de los empleados." });
                }

                var id = await InsertarPermutaAsync(cn, tx, empA.Id, empB.Id, desde, hasta, empA.CentroTrabajoId, motivo, autoriza, Usuario);

                // When A's work centre does not authorize, only the swap header is stored and no
                // days are saved.
                if (autoriza)
                    await GuardarDiasPermutaAsync(cn, tx, id, empA, empB, dias);

                tx.Commit();

                _log.LogInformation("{Usuario} registró la permuta {Id} entre {A} y {B} del {Desde} al {Hasta} ({Detalle})",
                    Usuario, id, empA.Id, empB.Id, desde, hasta, autoriza ? "con días" : "sin días");

                return Ok(new { ok = true, id, mensaje = autoriza ? "Permuta registrada y aplicada." : "Permuta registrada." });
            }
            catch (System.Exception ex)
            {
                // Any failure before Commit leaves the transaction uncommitted when it is
                // disposed, and the caller only gets a generic 500.
                _log.LogError(ex, "Error al registrar la permuta");
                return StatusCode(500, new { mensaje = "Error interno." });
            }
        }
    }
}
