/*
 * Serves attendance data for a date range and helps pick the payroll period to show.
 * TrazabilidadAsync checks the range, opens the attendance connection, hands the work to
 * CalcularRangoAsync, and turns each worker row into a JSON summary. ElegirDefaultAsync reads the
 * payroll period types, chooses one, and looks up the period that covers a given date or today.
 * NominaBasesAsync lists the payroll periods that fall inside a short range. Failures are logged;
 * the summary endpoint answers 502, while the other two return empty results.
 */
#pragma warning disable CS0618, CS0612, CS0236, 1591
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    /// <summary>Resumen de asistencia por trabajador en el rango pedido
    /// (asistencias, faltas, retardos, horas extra e incidencias).</summary>
    [HttpGet("trazabilidad")]
    public async Task<IActionResult> TrazabilidadAsync(DateTime? desde, DateTime? hasta, int? centro)
    {
        // Both bounds are required; a request with only one of them is rejected.
        if (desde == null || hasta == null)
            return BadRequest(new { mensaje = "Rango desde/hasta requerido" });

        // Times of day are dropped so the length checks and the lookup compare whole days only.
        var ini = desde.Value.Date;
        var fin = hasta.Value.Date;
        if (fin < ini) return BadRequest(new { mensaje = "El rango de asistencia es inválido" });
        // A range longer than 365 days is rejected; for example, 1 Jan 2024 to 1 Jan 2025 is 366
        // days and fails this check.
        if ((fin - ini).TotalDays > 365)
            return BadRequest(new { mensaje = "La vista muestra hasta 1 año aproximadamente." });

        try
        {
            using var asis = Db();
            await asis.OpenAsync();
            // When TablaAsync reports false, the SinTabla response is returned and nothing is
            // calculated.
            if (!await TablaAsync(asis)) return SinTabla();

            // A centro of zero or less becomes null, and a null centro stays null because null > 0
            // is false, so no centre filter is applied.
            var semana = await CalcularRangoAsync(asis, ini, fin, centro > 0 ? centro : null);
            // The response returns semana.Lunes and semana.Domingo, not the requested bounds. The
            // attendance count adds up days of class p, r or h. heMin adds He2Min and He3Min.
            // Incidents with key E are left out, and days of class sab are counted as enRevision.
            return Ok(new
                {
                    desde = semana.Lunes,
                    hasta = semana.Domingo,
                    filas = semana.Filas.Select(f => new
                    {
                        f.Id,
                        f.Nombre,
                        f.Centro,
                        f.Turno,
                        f.Dias,
                        codigo = f.Codigo ?? f.CodigoExpediente,
                        asistencias = f.Dias.Count(c => c.Clase == "p" || c.Clase == "r" || c.Clase == "h"),
                        f.Faltas,
                        f.Retardos,
                        f.RetardoMin,
                        heMin = f.He2Min + f.He3Min,
                        f.He3Min,
                        incidencias = f.Incidencias
                            .Where(k => k.Key != "E")
                            .ToDictionary(k => k.Key, k => k.Value),
                        enRevision = f.Dias.Count(c => c.Clase == "sab"),
                    }),
                    pendientes = semana.Bloqueos,
                    Avisos = semana.Avisos,
                });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Asistencia trazabilidad {I}-{F}", ini, fin);
            return StatusCode(502, new { mensaje = "No se pudo calcular la trazabilidad. Revisa el log." });
        }
    }

    /// <summary>Determina el tipo de periodo y el periodo de nómina que se muestran al
    /// entrar a Asistencia: un tipo explícito gana; si no, el de más empleados o el semanal.</summary>
    private async Task<(PeriodoNomina? Periodo, List<TipoPeriodo> Tipos)> ElegirDefaultAsync(
        int? tipo, DateTime? fecha)
    {
        // The list is created first so that the catch block can return whatever types were already
        // loaded.
        var tipos = new List<TipoPeriodo>();
        try
        {
            var sel = await NominaAsync();
            if (sel == null || !sel.Resolved) return (null, tipos);

            using var cx = new SqlConnection(sel.ConnectionString);
            await cx.OpenAsync();
            tipos = await NominaLecturaDatos.TiposPeriodoAsync<TipoPeriodo>(cx);

            if (tipos.Count == 0) return (null, tipos);

            // An explicit type id wins. Otherwise the type with the most employees is chosen, with
            // the lower Id winning a tie, so Id 1 beats Id 3 when both have 10 employees. If no
            // type has employees, the first name starting with Semana is used, and failing that
            // the first type. A null tipo matches no id.
            var elegido = tipos.FirstOrDefault(t => t.Id == tipo)
                ?? (tipos.Any(t => t.Empleados > 0)
                    ? tipos.OrderByDescending(t => t.Empleados).ThenBy(t => t.Id).First()
                    : tipos.FirstOrDefault(t => t.Nombre.StartsWith("Semana", StringComparison.OrdinalIgnoreCase))
                        ?? tipos[0]);

            // Marks the chosen type inside the returned list.
            elegido.Actual = true;

            // The local function captures cx and elegido, so it is only valid while the connection
            // is still open.
            Task<PeriodoNomina?> PeriodoDelTipoAsync(DateTime dia) =>
                NominaLecturaDatos.PeriodoPorFechaAsync<PeriodoNomina>(cx, elegido.Id, dia);

            PeriodoNomina? hoyRow;
            if (fecha != null)
            {
                // An explicit date is used as given, with no fallback search.
                hoyRow = await PeriodoDelTipoAsync(fecha.Value);
            }
            else
            {
                hoyRow = await PeriodoDelTipoAsync(DateTime.Now.Date);
                // If no period covers today, or the one found has already ended, the lookup is
                // repeated seven days before that period's start, or before today. If that lookup
                // finds nothing, the earlier row is kept.
                if (hoyRow == null
                        || hoyRow.Fin.Date < DateTime.Now.Date)
                {
                    // Sin periodo vigente → se busca hacia atrás desde el inicio del periodo.
                    var hist = await PeriodoDelTipoAsync(
                        (hoyRow?.Ini ?? DateTime.Now.Date).AddDays(-7));
                    hoyRow = hist ?? hoyRow;
                }
            }

            if (hoyRow != null)
            {
                // Dates are normalised, and EsSemanal is set from whether the Tipo name starts
                // with Semana.
                hoyRow.Ini = hoyRow.Ini.Date;
                hoyRow.Fin = hoyRow.Fin.Date;
                hoyRow.EsSemanal = hoyRow.Tipo.StartsWith(
                    "Semana", StringComparison.OrdinalIgnoreCase);
            }

            // Si la fila trajera un rango patológico, se descarta.
            if (hoyRow != null && (hoyRow.Fin - hoyRow.Ini).TotalDays > 62)
                hoyRow = null;

            return (hoyRow, tipos);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Asistencia default sin nómina");
            // The types loaded before the failure are still returned, with no period.
            return (null, tipos);
        }
    }

    /// <summary>Periodos de la base de nómina de la empresa que caen en el rango pedido.</summary>
    [HttpGet("nomina-bases")]
    public async Task<IActionResult> NominaBasesAsync(DateTime? desde, DateTime? hasta)
    {
        // Only desde is required. If hasta is missing, the range becomes that single day.
        if (desde == null)
            return BadRequest(new { mensaje = "Rango desde/hasta requerido" });
        var ini = desde.Value.Date;
        var fin = (hasta ?? desde).Value.Date;
        // The 62-day limit is the same one ElegirDefaultAsync uses to discard a period.
        if (fin < ini || (fin - ini).TotalDays > 62)
            return BadRequest(new { mensaje = "Rango inválido para el selector de nóminas" });

        try
        {
            var sel = await NominaAsync();
            // An unresolved payroll source still answers 200, with a null database and no periods.
            if (sel == null || !sel.Resolved)
                return Ok(new { nominaDb = (string?)null, periodos = Array.Empty<object>() });

            using var cx = new SqlConnection(sel.ConnectionString);
            var filas = await NominaLecturaDatos.PeriodosEnRangoAsync(cx, ini, fin);
            // Tuple items are mapped by position, and dates are formatted as dd-MM-yyyy.
            return Ok(new
            {
                nominaDb = sel.Db,
                periodos = filas.Select(r => new
                {
                    tipo      = r.Item1,
                    numero    = r.Item2,
                    ejercicio = r.Item3,
                    inicio    = r.Item4.ToString("dd-MM-yyyy"),
                    fin       = r.Item5.ToString("dd-MM-yyyy"),
                })
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Asistencia bases-nómina {I}-{F}", ini, fin);
            // Errors return 200 with error set to true, unlike the 502 from the summary endpoint.
            return Ok(new { nominaDb = (string?)null, periodos = Array.Empty<object>(), error = true });
        }
    }
}
