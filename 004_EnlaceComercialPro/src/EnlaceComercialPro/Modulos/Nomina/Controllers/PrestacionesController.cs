/*
 * Serves an HTTP API that works out each employee's year-end bonus and vacation figures for one
 * year, then returns them as JSON or writes them to an Excel workbook. Both actions first pass the
 * requested year through Anio and then call PrestacionesService.CalcularAsync for the full
 * computation. Every request therefore recomputes from scratch, and no state is shared between
 * calls. Lista adds fixed reference values to the result, while Exportar optionally filters by
 * status in memory and maps each result to one spreadsheet row. Failures in either action are
 * logged and answered with a generic 500.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Extensions.Logging;
using MiniExcelLibs;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

// ══════════════════════════════════════════════════════════════════════
// PrestacionesController — cálculo de aguinaldo + vacaciones derivados
// del historial + Excel para el contador.
// ══════════════════════════════════════════════════════════════════════
[ApiController]
[Route("api/rrhh/prestaciones")]
[Authorize(Policy = "Interno")]
[RequiresPermission("Nomina", "Empleados.Prestaciones")]
// La ruta cuelga de MOD_RRHH_GRP (raíz ES/EF) + MOD_EMPLEADOS (origen).
[ModuloActivo("MOD_EMPLEADOS", "MOD_RRHH_GRP")]
public partial class PrestacionesController : ControllerBase
{
    private readonly PrestacionesService _svc;
    private readonly ILogger<PrestacionesController> _log;

    public PrestacionesController(PrestacionesService svc, ILogger<PrestacionesController> log)
    { _svc = svc; _log = log; }

    // Año legal a calcular. Sin valor o fuera de rango se usa el año en curso.
    private static int Anio(int? anio)
    {
        if (anio.HasValue)
        {
            int a = anio.GetValueOrDefault();
            // Accepts only years 2000 through 2100 inclusive. A missing value, or a year such as
            // 1999 or 2101, falls through to the current year of the server's local clock.
            if (a >= 2000 && a <= 2100) return anio.Value;
        }
        return DateTime.Now.Year;
    }

    // ══════════════════════════════════════════════════════════════════
    // GET lista — cálculo completo del año, con tope HeavyOpPolicy.
    // ══════════════════════════════════════════════════════════════════
    [HttpGet("")]
    [EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> Lista(int? anio)
    {
        try
        {
            int a = Anio(anio);
            // El motor reusable completo — Lista solo proyecta a la forma pedida
            var (r, ultimoRecibo) = await _svc.CalcularAsync(a);
            // The second tuple element becomes ultimoReciboEmpresa, and the employee list is
            // returned unfiltered. The uma and exentoTope values do not change with the chosen
            // year: 113.14 × 30 = 3394.20 after rounding to two decimals.
            return Ok(new
            {
                anio = a,
                uma        = 113.14m,
                exentoTope = Math.Round(113.14m * 30m, 2),
                ultimoReciboEmpresa = ultimoRecibo,
                empleados = r
            });
        }
        catch (Exception ex)
        {
            // The exception detail goes only to the log; the client always receives the same fixed
            // message.
            _log.LogError(ex, "Prestaciones: error lista");
            return StatusCode(500, new { mensaje = "Error interno." });
        }
    }

    // ══════════════════════════════════════════════════════════════════
    // GET exportar — MiniExcel.
    // ══════════════════════════════════════════════════════════════════
    [HttpGet("exportar")]
    [EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> Exportar(int? anio, string? estatus)
    {
        try
        {
            int a = Anio(anio);
            // Runs the same computation as Lista. The company-wide last receipt is discarded
            // because the sheet carries a per-employee "Ultimo Recibo" column instead.
            var (r, _) = await _svc.CalcularAsync(a);

            // Filtro opcional por estatus, en memoria.
            estatus = (estatus ?? "").ToUpperInvariant();
            // Upper-casing the query value makes "baja" filter like "BAJA". A null, empty or
            // unrecognised value leaves every employee in the export. In the rows below, the
            // bonus-to-pay, exempt and taxed cells stay empty for anyone whose status is not
            // ACTIVO.
            if (estatus is "ACTIVO" or "BAJA")
                r = r.Where(x => x.Estatus == estatus).ToList();

            // Una fila por empleado: la hoja la consume el contador (despacho).
            var rows = r.Select(x => new Dictionary<string, object?>
            {
                ["Estatus"]    = x.Estatus,
                ["Nombre"]     = Trunc(x.Nombre),
                ["Puesto"]     = Trunc(x.Puesto),
                ["NSS"]        = Trunc(x.Nss),
                ["Ingreso"]    = FechaIso(x.Ingreso),
                ["Baja"]       = FechaIso(x.Baja),
                ["Salario $"]  = x.SalarioDiario,
                [$"Periodos {a}"] = string.Join(", ", x.Periodos ?? new()) + (x.FuentePeriodos == "SAT" ? " (SAT)" : ""),
                [$"Dias Aguinaldo {a}"] = x.DiasAnio,
                ["Aguinaldo ($)"]      = x.AguinaldoAnio,
                ["Aguinaldo Pagado"]   = x.AguinaldoPagado,
                ["Aguinaldo por Pagar"]= x.Estatus == "ACTIVO" ? x.AguinaldoPorPagar : null,
                ["Exento"]             = x.Estatus == "ACTIVO" ? x.Exento : null,
                ["Gravado"]            = x.Estatus == "ACTIVO" ? x.Gravado : null,
                ["Diferencia"]         = x.AguinaldoDiferencia,
                ["Antig Desde"]        = FechaIso(x.AntiguedadDesde),
                ["Antig Años"]         = x.AniosCumplidos,
                ["Aniversario"]        = FechaIso(x.UltimoAniversario),
                ["Vac Dias/Año"]       = x.DiasVacAnioCumplido,
                ["Vac Tomados"]        = x.DiasVacTomados,
                ["Saldo Vac"]          = x.SaldoVac,
                ["Proporcional"]       = x.DiasVacProporcional,
                ["Valor Saldo Vac"]    = x.ValorSaldoVac,
                ["Vac Finiquito"]      = x.VacFiniquitoCorresponde,
                ["Vac Finiq Pagado"]   = x.VacFiniquitoPagado,
                ["Vac Finiq Diferencia"]= x.VacFiniquitoDiferencia,
                ["Ultimo Recibo"]      = FechaIso(x.UltimoRecibo),
                ["Observaciones"]      = Trunc(string.Join("; ", x.Observaciones ?? new()))
            }).ToList();
            // An empty service result and a status filter that matches nobody both end here with
            // 404 rather than an empty workbook.
            if (rows.Count == 0) return NotFound(new { mensaje = "No hay datos para exportar." });

            using var ms = new MemoryStream();
            // Writes the workbook into the stream with each dictionary's keys as the header row.
            // The sheet name, the file name and two headers carry the year; for example, "Periodos
            // 2024" appears when a is 2024.
            ms.SaveAs(rows, sheetName: $"Prestaciones {a}");
            // ToArray copies the whole buffer regardless of the stream position, so no rewind is
            // needed after writing.
            return File(ms.ToArray(),
                "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet",
                $"PRESTACIONES_{a}_SOLID2D_EXCEL.xlsx");
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Prestaciones: error exportar");
            return StatusCode(500, new { mensaje = "Error interno." });
        }
    }

    // ──────────────────────────────────────────────────────────────────
    // Helpers
    // ──────────────────────────────────────────────────────────────────
    private static string FechaIso(DateTime? d) => d?.ToString("yyyy-MM-dd") ?? "";

    /// <summary>
    /// Prefixes an apostrophe when the text starts with =, +, -, @, tab or carriage return, so a
    /// spreadsheet program shows the cell as text instead of reading it as a formula. Any other
    /// text is returned unchanged and is never shortened.
    /// </summary>
    private static string Trunc(string? s)
    {
        // Turns null into an empty string, so the first-character check is skipped and the cell is
        // written empty rather than null.
        s ??= "";
        return s.Length > 0 && "=+-@\t\r".IndexOf(s[0]) >= 0 ? "'" + s : s;
    }
}
