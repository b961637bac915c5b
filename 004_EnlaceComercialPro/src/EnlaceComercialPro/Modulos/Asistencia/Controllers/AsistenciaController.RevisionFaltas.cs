/*
 * Serves three read-only attendance endpoints to internal payroll users who hold the listed
 * permissions. Each endpoint opens its own SQL connection and checks that the tables it needs
 * exist before it queries. Any exception becomes a logged, generic 500 reply. The review endpoint
 * evaluates the last seven closed days and keeps only employees whose absences call for a written
 * report. The closing endpoint pairs that closing's attendance rows with recorded signatures, and
 * the incidents endpoint merges a year's applied and pending cutoff dates into one date-sorted
 * list.
 */
using System.Security.Claims;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using static EnlaceComercialPro.Modulos.Asistencia.Servicios.FaltasAcumuladas;
using Microsoft.Data.SqlClient;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using System;
using System.Data;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

/// <summary>Asistencia del módulo Nómina: las faltas por cierre se jalan de aquí.</summary>
public partial class AsistenciaController : ControllerBase
{
    // ── Revisión de faltas recientes ──
    [HttpGet("revision")]
    public async Task<IActionResult> Revision([FromQuery] int? centro)
    {
        try
        {
            await using var cn = Db();
            await cn.OpenAsync();
            // Gives the missing-table reply before any calculation, so a database without the
            // table gets that reply instead of a 500.
            if (!await TablaAsync(cn)) return SinTabla();

            // Today is read through the open connection, and the window ends yesterday so the
            // unfinished current day is never judged: if today is day 10, ayer is day 9 and desde
            // is day 3, seven days inclusive.
            var hoy = await HoyAsync(cn);
            var ayer = hoy.Date.AddDays(-1);
            var desde = ayer.AddDays(-6);

            // A missing, zero or negative centro becomes null, which is passed on as no center
            // filter.
            var sem = await CalcularRangoAsync(cn, desde, ayer, centro > 0 ? centro : null, false, null, null);

            // Each row is paired with its absence evaluation up to ayer, and only rows that
            // require a report are kept.
            var filas = sem.Filas
                .Select(x => (x, EvaluarFaltas(x, ayer)))
                .Where(x => RequiereActa(x.Item2, null))
                .ToList();

            // Reports already registered are looked up only for employees that survived the
            // filter.
            var actas = await ActasRegistradasAsync(cn, filas.Select(x => x.Item1.Id));

            // Rows at level "acta" come first, then higher totals, then by name.
            return Ok(new
            {
                revisadoDesde = desde.ToString("yyyy-MM-dd"),
                revisadoHasta = ayer.ToString("yyyy-MM-dd"),
                puedeGuardar = PuedeGuardarActa(),
                filas = filas
                    .OrderBy(x => x.Item2.Nivel == "acta" ? 0 : 1)
                    .ThenByDescending(x => x.Item2.Total)
                    .ThenBy(x => x.Item1.Nombre)
                    .Select(x => FilaRevision(x.Item1, x.Item2, actas)),
            });
        }
        catch (Exception ex)
        {
            // Details go only to the log; the client always gets the same short message.
            _log.LogError(ex, "Revisión de asistencia");
            return StatusCode(500, new { message = "Error." });
        }
    }

    // ── Asistencia por cierre ──
    [HttpGet("cierre/{id:int}")]
    public async Task<IActionResult> Cierre(int id)
    {
        try
        {
            await using var cn = Db();
            await cn.OpenAsync();
            // Same early reply as the review endpoint, but checking the signature table.
            if (!await TablaFirmaAsync(cn)) return SinTabla();

            // El periodo de la evidencia es el corte del cierre al que pertenece:
            // sólo la asistencia de ESE periodo forma parte de él.
            var (cierre, sem, sinActa) = await CierreParaFirmaAsync(cn, id);
            // A non-null sinActa is a ready reply that ends the request; otherwise cierre and sem
            // are used below with the null-forgiving operator.
            if (sinActa != null) return sinActa;

            var firmados = await FirmasDelCierreAsync(cn, id);

            var filas = sem!.Filas.OrderBy(x => x.Centro).ThenBy(x => x.Nombre).Select(x =>
            {
                // The cast to a nullable tuple gives both branches of the conditional one type, so
                // an employee without a signature gets null and is shown as "pendiente".
                var f = firmados.TryGetValue(x.Id, out var d) ? d : ((int, string, string, string, DateTime)?)null;
                return new
                {
                    id = x.Id,
                    nombre = x.Nombre,
                    centro = x.Centro,
                    estado = f == null ? "pendiente" : "firmo",
                    firmaPdf = f == null ? null : $"/api/firmas/{f.Value.Item1}/pdf",
                    proveedor = f?.Item3,
                    modelo = f?.Item4,
                    firmadoEl = f == null ? null : (DateTime?)f.Value.Item5,
                };
            }).ToList();

            return Ok(new
            {
                cierreId = id,
                periodo = cierre!.PeriodoNumero,
                enviado = cierre.EnviadoIdPeriodo != null,
                filas,
                firmados = filas.Count(x => x.estado == "firmo"),
                inconformes = 0,
                pendientes = filas.Count(x => x.estado == "pendiente"),
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Asistencia del cierre {Id}", id);
            return StatusCode(500, new { message = "Error." });
        }
    }

    [HttpGet("incidencias")]
    public async Task<IActionResult> Incidencias([FromQuery] int? anio)
    {
        // Without anio the current year is used; despite its name, hoy holds a year number here.
        var hoy = anio ?? Today().Year;
        try
        {
            await using var cn = Db();
            await cn.OpenAsync();

            var aplicado = CortesAplicados.PorLlave(hoy);

            // Applied entries are keyed by date and mapped to the same three properties as the
            // pending ones.
            var aplicadas = aplicado.Select(x => new
            {
                fecha = x.Key.ToString("yyyy-MM-dd"),
                nombre = x.Value,
                origen = "aplicado",
            });

            // Pending dates are read only when their tables exist; otherwise an empty sequence
            // with the same property names and types is used, so both branches share one anonymous
            // type and Concat compiles.
            var pendientes = await TablasIncidenciasAsync(cn)
                ? (await CortesPendientesAsync(cn, hoy)).Select(x => new
                {
                    fecha = x.Item1.ToString("yyyy-MM-dd"),
                    nombre = x.Item2,
                    origen = "pendiente",
                })
                : Enumerable.Empty<object>().Select(_ => new
                {
                    fecha = "",
                    nombre = "",
                    origen = "",
                });

            // Because dates are yyyy-MM-dd strings, ordering them as text is chronological; a date
            // that is both applied and pending appears twice.
            return Ok(aplicadas.Concat(pendientes).OrderBy(x => x.fecha));
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "El calendario de incidencias");
            return StatusCode(500, new { message = "Error." });
        }
    }
}
