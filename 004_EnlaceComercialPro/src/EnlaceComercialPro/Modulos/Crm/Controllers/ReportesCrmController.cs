/*
 * Serves the CRM report pages and their JSON endpoints, and turns the eight basic reports into
 * spreadsheet downloads. Basic reports and the export go through _svc; the trend, funnel,
 * stage-time, anomaly, CSAT and snapshot endpoints go through _avz and are never exported. Most
 * endpoints clamp numeric query values to fixed ranges and pass the current user's audit identity
 * to the service. Date ranges are normalised by FinInclusivo so that a bare end date covers its
 * whole day.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Reportes;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using MiniExcelLibs;
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

/// <summary>
/// Reportes del CRM. Capa delgada: valida y delega al servicio. La exportación a Excel usa MiniExcel.
/// </summary>
[Authorize(Policy = "Crm.Read")]
[Route("Crm/Reportes")]
[ModuloActivo("MOD_CRM")]
[RequiresPermission("CRM.Reportes")]
public class ReportesCrmController : Controller
{
    /// <summary>
    /// Serves the basic reports, both as JSON and through Exportar.
    /// </summary>
    private readonly IReportesCrmService _svc;
    /// <summary>
    /// Serves only the advanced endpoints; none of its results can be exported.
    /// </summary>
    private readonly IReportesAvanzadosService _avz;
    public ReportesCrmController(IReportesCrmService svc, IReportesAvanzadosService avz) { _svc = svc; _avz = avz; }

    // --- API específicas de la UI avanzada (tendencias, funnel, tiempo en etapa, anomalías, CSAT) ---

    [HttpGet("api/tendencia-pipeline")]
    public async Task<IActionResult> TendenciaPipeline([FromQuery] int dias = 30)
    {
        // A non-manager gets ok=true with empty rows instead of an error, so the response keeps
        // its usual shape and soloGerencia says why it is empty.
        if (!User.EsGerencia()) return Json(new { ok = true, rows = Array.Empty<object>(), soloGerencia = true });
        // The value is clamped before it reaches the service: 0 or a negative becomes 1 and 1000
        // becomes 365.
        var d = await _avz.TendenciaPipelineAsync(Math.Clamp(dias, 1, 365));
        return Json(new { ok = true, rows = d });
    }

    [HttpGet("api/tendencia-tickets")]
    public async Task<IActionResult> TendenciaTickets([FromQuery] int dias = 30)
    {
        if (!User.EsGerencia()) return Json(new { ok = true, rows = Array.Empty<object>(), soloGerencia = true });
        var d = await _avz.TendenciaTicketsAsync(Math.Clamp(dias, 1, 365)); return Json(new { ok = true, rows = d });
    }

    /// <summary>
    /// Unlike the trend endpoints, this one is not limited to managers; the audit identity goes to
    /// the service instead.
    /// </summary>
    [HttpGet("api/funnel-conversion")]
    public async Task<IActionResult> FunnelConversion([FromQuery] DateTime? desde, [FromQuery] DateTime? hasta)
    {
        var d = await _avz.FunnelConversionAsync(desde, FinInclusivo(hasta), User.AuditoriaUsuario());
        return Json(new { ok = true, rows = d });
    }

    [HttpGet("api/tiempo-en-etapa")]
    public async Task<IActionResult> TiempoEnEtapa()
    {
        var d = await _avz.TiempoEnEtapaAsync(User.AuditoriaUsuario());
        return Json(new { ok = true, rows = d });
    }

    [HttpGet("api/anomalias-prospectos")]
    public async Task<IActionResult> AnomaliasProspectos([FromQuery] int dias = 60, [FromQuery] decimal zUmbral = 2.0m)
    {
        if (!User.EsGerencia()) return Json(new { ok = true, rows = Array.Empty<object>(), soloGerencia = true });
        // The window has a floor of 5 days, not 1, and the z threshold is held between 1.0 and
        // 5.0, so 0.5 becomes 1.0 and 9 becomes 5.0.
        var d = await _avz.AnomaliasProspectosAsync(Math.Clamp(dias, 5, 365), Math.Clamp(zUmbral, 1.0m, 5.0m));
        return Json(new { ok = true, rows = d });
    }

    [HttpGet("api/csat-promedio")]
    public async Task<IActionResult> CsatPromedio([FromQuery] int dias = 30)
    {
        // The result is returned under promedio rather than rows.
        var d = await _avz.CsatPromedioAsync(Math.Clamp(dias, 1, 365), User.AuditoriaUsuario());
        return Json(new { ok = true, promedio = d });
    }

    [ValidateAntiForgeryToken]
    [HttpPost("api/snapshot-ahora")]
    public async Task<IActionResult> SnapshotAhora()
    {
        // This POST refuses non-managers with an explicit 403, unlike the GET endpoints, which
        // return an empty result.
        if (!User.EsGerencia()) return StatusCode(403, new { ok = false, error = "Solo administradores." });
        // The number returned by the service is passed back to the caller as total.
        var n = await _avz.GenerarSnapshotHoyAsync();
        return Json(new { ok = true, total = n });
    }

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Reportes CRM";
        ViewBag.Modulo = "Crm";
        // The view is addressed by its full path because it lives under Modules rather than the
        // default Views folder.
        return View("~/Views/Crm/Reportes/Index.cshtml");
    }

    /// <summary>
    /// Dashboard: KPIs, tendencias, funnel y cola de trabajo; los datos se cargan desde las API JSON.
    /// </summary>
    [HttpGet("dashboard")]
    public IActionResult Dashboard()
    {
        ViewData["Title"] = "Dashboard CRM — Enlace Comercial";
        ViewBag.Modulo = "Crm";
        return View("~/Views/Crm/Reportes/Dashboard.cshtml");
    }

    // --- API JSON por reporte ---

    // "hasta" es fin INCLUSIVO: si el extremo no trae hora, se toma el FIN de ese día;
    // si el cliente eligió una hora, se respeta tal cual. Aplica a todos los reportes.
    private static DateTime? FinInclusivo(DateTime? h)
        => h.HasValue && h.Value.TimeOfDay == TimeSpan.Zero ? h.Value.Date.AddDays(1).AddTicks(-1) : h;

    /// <summary>
    /// Each one-line endpoint follows the same pattern: clamp or normalise the inputs, call the
    /// service with the audit identity, and wrap the result as rows.
    /// </summary>
    [HttpGet("api/pipeline-vendedor")]
    public async Task<IActionResult> PipelineVendedor([FromQuery] DateTime? desde, [FromQuery] DateTime? hasta)
    { var d = await _svc.PipelinePorVendedorAsync(desde, FinInclusivo(hasta), User.AuditoriaUsuario()); return Json(new { ok = true, rows = d }); }

    /// <summary>
    /// Months are held to 1–36; a request for 0 months returns one month.
    /// </summary>
    [HttpGet("api/ganados-perdidos-mes")]
    public async Task<IActionResult> GanadosPerdidosMes([FromQuery] int meses = 12)
    { var d = await _svc.GanadosPerdidosPorMesAsync(Math.Clamp(meses, 1, 36), User.AuditoriaUsuario()); return Json(new { ok = true, rows = d }); }

    [HttpGet("api/tickets-agente")]
    public async Task<IActionResult> TicketsAgente([FromQuery] DateTime? desde, [FromQuery] DateTime? hasta)
    { var d = await _svc.TicketsPorAgenteAsync(desde, FinInclusivo(hasta), User.AuditoriaUsuario()); return Json(new { ok = true, rows = d }); }

    [HttpGet("api/tickets-nivel-estado")]
    public async Task<IActionResult> TicketsNivelEstado()
    { var d = await _svc.TicketsPorNivelEstadoAsync(User.AuditoriaUsuario()); return Json(new { ok = true, rows = d }); }

    [HttpGet("api/actividades-tipo")]
    public async Task<IActionResult> ActividadesTipo([FromQuery] DateTime? desde, [FromQuery] DateTime? hasta)
    { var d = await _svc.ActividadesPorTipoAsync(desde, FinInclusivo(hasta), User.AuditoriaUsuario()); return Json(new { ok = true, rows = d }); }

    [HttpGet("api/forecast-etapa")]
    public async Task<IActionResult> ForecastEtapa()
    { var d = await _svc.ForecastPorEtapaAsync(User.AuditoriaUsuario()); return Json(new { ok = true, rows = d }); }

    /// <summary>
    /// The default of 60 days matches the default used by Exportar.
    /// </summary>
    [HttpGet("api/licencias-por-vencer")]
    public async Task<IActionResult> LicenciasPorVencer([FromQuery] int dias = 60)
    { var d = await _svc.LicenciasPorVencerAsync(Math.Clamp(dias, 1, 365), User.AuditoriaUsuario()); return Json(new { ok = true, rows = d }); }

    [HttpGet("api/leads-canal")]
    public async Task<IActionResult> LeadsCanal([FromQuery] DateTime? desde, [FromQuery] DateTime? hasta)
    { var d = await _svc.LeadsPorCanalCampanaAsync(desde, FinInclusivo(hasta), User.AuditoriaUsuario()); return Json(new { ok = true, rows = d }); }

    // --- Exportación a Excel (MiniExcel) ---

    [HttpGet("api/exportar/{reporte}")]
    public async Task<IActionResult> Exportar(string reporte, [FromQuery] DateTime? desde, [FromQuery] DateTime? hasta, [FromQuery] int meses = 12, [FromQuery] int dias = 60)
    {
        // El usuario de auditoría se toma del contexto autenticado, no de un querystring.
        var u = User.AuditoriaUsuario();
        // Both values are clamped even for reports that ignore them, so every case below gets the
        // same ranges as the JSON endpoints.
        meses = Math.Clamp(meses, 1, 36); dias = Math.Clamp(dias, 1, 365);

        // Every case fills this, so the switch always leaves it assigned.
        IEnumerable<dynamic> filas;
        // The route segment picks the report; the case names must match EsReporteValido exactly,
        // including case.
        switch (reporte)
        {
            case "pipeline-vendedor":    filas = await _svc.PipelinePorVendedorAsync(desde, FinInclusivo(hasta), u); break;
            case "ganados-perdidos-mes": filas = await _svc.GanadosPerdidosPorMesAsync(meses, u); break;
            case "tickets-agente":       filas = await _svc.TicketsPorAgenteAsync(desde, FinInclusivo(hasta), u); break;
            case "tickets-nivel-estado": filas = await _svc.TicketsPorNivelEstadoAsync(u); break;
            case "actividades-tipo":     filas = await _svc.ActividadesPorTipoAsync(desde, FinInclusivo(hasta), u); break;
            case "forecast-etapa":       filas = await _svc.ForecastPorEtapaAsync(u); break;
            case "licencias-por-vencer": filas = await _svc.LicenciasPorVencerAsync(dias, u); break;
            case "leads-canal":          filas = await _svc.LeadsPorCanalCampanaAsync(desde, FinInclusivo(hasta), u); break;
            // An unknown name always ends up here with no rows, so it always reaches the 404
            // below.
            default:                     filas = Enumerable.Empty<object>(); break;
        }

        // Un reporte desconocido NO genera un Excel vacío como si fuera éxito:
        // si no hay filas y el nombre no es válido → 404 explícito.
        var lista = filas.ToList();
        // A known report with no data still passes and downloads a sheet without rows; only an
        // unknown name is refused.
        if (lista.Count == 0 && !EsReporteValido(reporte))
            return NotFound(new { ok = false, error = "Reporte no reconocido." });

        // Cada celda pasa por SanitizarCelda antes de llegar a MiniExcel: neutraliza
        // la inyección de fórmulas (=,+,-,@).
        var filasSeguras = lista
            .Select(r =>
            {
                // Each row must be dictionary-shaped, and the cast throws InvalidCastException
                // otherwise; its keys become the sheet's column headers.
                var d = (IDictionary<string, object>)r;
                var fila = new Dictionary<string, object>(d.Count);
                // Values are copied into a new dictionary so that only sanitised values reach
                // MiniExcel.
                foreach (var kv in d) fila[kv.Key] = SanitizarCelda(kv.Value);
                return fila;
            })
            .ToList();

        // The stream is not disposed here, because the file result disposes it after writing the
        // response.
        var ms = new MemoryStream();
        ms.SaveAs(filasSeguras);
        // The stream is rewound after writing; otherwise the response would start at the end and
        // send an empty body.
        ms.Position = 0;
        // The file name uses server local time to the minute, and reporte is always one of the
        // eight known names at this point, for example leads-canal_20250101_0930.xlsx.
        var nombreArchivo = $"{reporte}_{DateTime.Now:yyyyMMdd_HHmm}.xlsx";
        return File(ms, "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet", nombreArchivo);
    }

    // Validación del nombre de reporte (mantener sincronizada con los case de Exportar()).
    private static bool EsReporteValido(string r) => r switch
    {
        "pipeline-vendedor" or "ganados-perdidos-mes" or "tickets-agente" or "tickets-nivel-estado"
        or "actividades-tipo" or "forecast-etapa" or "licencias-por-vencer" or "leads-canal" => true,
        _ => false
    };

    // Neutraliza formula injection en celdas de exportación a Excel.
    // Excel interpreta =,+,-,@ al inicio de un texto como fórmula; el prefijo apóstrofo
    // en celdas de texto es la defensa estándar. Los valores que no son texto no se tocan.
    private static object SanitizarCelda(object? v)
    {
        // Only a non-empty string whose first character is =, +, - or @ is changed: "=1+1" becomes
        // "'=1+1", and "-5" as text becomes "'-5", while a numeric -5 is left alone.
        if (v is string s && s.Length > 0 && "=+-@".IndexOf(s[0]) >= 0) return "'" + s;
        // A null value becomes an empty string, so the cell is written blank.
        return v ?? "";
    }
}
