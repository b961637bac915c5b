/*
 * Serves attendance data for payroll work: it lists the current payroll type's periods with each
 * period's attendance closing and submission state, returns one employee's closing data for a
 * week, and prepares a closing for signing. The period list reads periods over a separate payroll
 * connection and closes it before the local connection is used to look up closings and
 * submissions. Each endpoint logs failures and answers 500 with a generic message. The signing
 * helper returns either a loaded closing and week or a ready error result.
 */
using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        /// <summary>Periodos de nómina del tipo actual, cada uno con su cierre de asistencia vigente
        /// y, si el cierre ya se envió, el estado de ese envío.</summary>
        [HttpGet("nomina/periodos")]
        public async Task<IActionResult> NominaPeriodos([FromQuery] DateTime? fecha, [FromQuery] int? tipo, [FromQuery] int? n, [FromQuery] int? centro)
        {
            try
            {
                // Read once so every row's enCurso flag and the period query use the same day.
                var hoy = DateTime.Today;
                var (_, lista) = await PeriodoCierreAsync(fecha ?? hoy, tipo);
                var actual = lista.FirstOrDefault(t => t.Actual);
                // The type list is still returned when no type is current.
                if (actual == null) return Ok(new { sinNomina = true, periodos = Array.Empty<object>(), tipos = lista });

                var ctx = await NominaAsync();
                // A missing or unresolved payroll context gives the same empty answer as having no
                // current type.
                if (ctx == null || !ctx.Resolved) return Ok(new { sinNomina = true, periodos = Array.Empty<object>(), tipos = lista });
                // Defaults to 18 and is clamped to 1..365, so n=0 becomes 1 and n=1000 becomes
                // 365.
                int ciclo = Math.Clamp(n ?? 18, 1, 365);

                List<CatNominaPeriodoLite> periodos;
                // This connection is disposed before the local one opens, so only one is held at a
                // time.
                await using (var cnL = new SqlConnection(ctx.ConnectionString))
                {
                    await cnL.OpenAsync();
                    periodos = await NominaLecturaDatos.PeriodosParaListaAsync<CatNominaPeriodoLite>(cnL, actual.Id, fecha, hoy, ciclo);
                }

                await using var cn = Db();
                await cn.OpenAsync();
                // When this is false, every row gets a null cierre without a query.
                var tablas = await TablasIncidenciasAsync(cn);

                var filas = new List<object>();
                foreach (var p in periodos)
                {
                    var fila = new PeriodoCierre
                    {
                        IdTipo = actual.Id,
                        Tipo = actual.Nombre,
                        Numero = p.Numero,
                        Ejercicio = p.Ejercicio,
                        Ini = p.Ini.Date,
                        Fin = p.Fin.Date,
                        EsSemanal = actual.Nombre.StartsWith("Semanal", StringComparison.OrdinalIgnoreCase)
                    };
                    // A centro of zero or below is passed as null; for example, centro=0 gives
                    // null and centro=4 gives 4.
                    object? cierre = tablas ? await CierreVigenteAsync(cn, fila.Ini, (centro ?? 0) > 0 ? centro : null, fila) : null;
                    int? idEnviado = CierreEnviadoId(cierre);
                    // The submission is only checked when the closing yields a sent id; the check
                    // uses both the local connection and the payroll connection string.
                    object? cpq = idEnviado.HasValue
                        ? await RevisarEnvioCpqAsync(cn, ctx.ConnectionString, idEnviado.Value)
                        : null;
                    filas.Add(new
                    {
                        numero = p.Numero,
                        ejercicio = p.Ejercicio,
                        inicio = fila.Ini.ToString("yyyy-MM-dd"),
                        fin = fila.Fin.ToString("yyyy-MM-dd"),
                        enCurso = fila.Fin >= hoy,
                        cpqCalculado = p.Calculado,
                        cpqAfectado = p.Afectado,
                        cierre,
                        envioCpq = cpq
                    });
                }

                return Ok(new { tipo = actual.Nombre, idTipo = actual.Id, nominaDb = ctx.Db, tipos = lista, periodos = filas, puedeCerrar = RhCompleto() });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Periodos de nómina");
                return StatusCode(500, new { mensaje = "No se pudieron obtener los periodos." });
            }
        }

        [HttpGet("nomina/cierre/semana")]
        public async Task<IActionResult> CierreSemana([FromQuery] DateTime? fecha, [FromQuery] int expedienteId)
        {
            try
            {
                var desde = (fecha ?? DateTime.Today).Date;
                await using var cn = Db();
                await cn.OpenAsync();
                if (!await TablaAsync(cn)) return SinTabla();
                // The scope check runs after the table check and before any week data is read.
                if (await FueraDeAlcanceAsync(cn, expedienteId)) return Forbid();
                // The window runs from the start date to six days later at 23:00, so a start at
                // 00:00 on day one ends at 23:00 on day seven.
                var semana = await CierreDatos.CierreParaSemanaAsync(cn, expedienteId, desde, desde.AddDays(6).AddHours(23));
                return Ok(semana);
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Cierre de semana del expediente {ExpedienteId}", expedienteId);
                return StatusCode(500, new { mensaje = "No se pudieron obtener los periodos." });
            }
        }

        /// <summary>
        /// Carga un cierre para firmarlo: debe existir, estar cerrado y tener un resumen legible.
        /// Si el usuario tiene alcance limitado, la semana conserva solo las filas permitidas.
        /// </summary>
        private async Task<(CierreFirma? Cierre, Semana? Semana, IActionResult? Error)> CierreParaFirmaAsync(SqlConnection db, int id)
        {
            var cierre = await CierresDatos.EnvioAsync<CierreFirma>(db, id);
            if (cierre == null) return (null, null, NotFound());
            // Only the exact state "Cerrado" passes.
            if (cierre.Estado != "Cerrado")
                return (cierre, null, BadRequest(new { mensaje = "El cierre no está listo para firmarse." }));

            Semana? semana = null;
            try
            {
                // A null summary is read as an empty string. Any deserialization exception is
                // swallowed, so bad JSON and a missing summary both end in the same BadRequest.
                semana = JsonSerializer.Deserialize<Semana>(cierre.Resumen ?? "");
            }
            catch { }
            if (semana == null)
                return (cierre, null, BadRequest(new { mensaje = "El resumen del cierre no es válido." }));

            var alcance = await AlcanceAsync(db);
            // A null scope means the week keeps all its rows.
            if (alcance != null)
            {
                var ids = semana.Filas.Select(f => f.Id).ToList();
                var permitidos = await CierresDatos.EmpleadosPermitidosAsync(db, ids, alcance);
                // This replaces the week's row list, keeping only rows whose Id is in the
                // permitted set. The closing itself is returned unchanged.
                semana.Filas = semana.Filas.Where(f => permitidos.Contains(f.Id)).ToList();
            }
            // A null Error marks success. Callers must check it before using the other two values.
            return (cierre, semana, null);
        }
    }

}
