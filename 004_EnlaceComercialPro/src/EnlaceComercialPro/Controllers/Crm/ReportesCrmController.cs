/*
 * Serves the CRM reports area: two HTML pages, JSON endpoints that pass query values unchanged to
 * two report services, and an Excel export. Every JSON response wraps the service result in an
 * object whose success field is always true in this code. Service failures surface as exceptions
 * rather than as success = false. The export reuses the same IReportesCrmService calls as the JSON
 * endpoints, picked by a route segment, and streams the rows back as an xlsx built with MiniExcel.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using MiniExcelLibs;
using EnlaceComercialPro.Services.Crm.Reportes;

namespace EnlaceComercialPro.Controllers.Crm
{
    /// <summary>
    /// Applied at class level, so every action, including the export and the snapshot POST,
    /// requires an authenticated user.
    /// </summary>
    [Authorize]
    [Route("Crm/Reportes")]
    public class ReportesCrmController : Controller
    {
        /// <summary>
        /// Backs the basic report endpoints and is the only source used by Exportar.
        /// </summary>
        private readonly IReportesCrmService _svc;
        /// <summary>
        /// Backs the trend, funnel, stage-time, anomaly, CSAT and snapshot endpoints; none of these
        /// can be exported through Exportar.
        /// </summary>
        private readonly IReportesAvanzadosService _avz;

        public ReportesCrmController(IReportesCrmService svc, IReportesAvanzadosService avz)
        {
            _svc = svc;
            _avz = avz;
        }

        /// <summary>
        /// dias defaults to 30 when the query omits it and is not checked here, so zero or negative
        /// values reach the service as given.
        /// </summary>
        [HttpGet("api/tendencia-pipeline")]
        public async Task<IActionResult> TendenciaPipeline([FromQuery] int dias = 30) =>
            Json(new { success = true, items = await _avz.TendenciaPipelineAsync(dias) });

        [HttpGet("api/tendencia-tickets")]
        public async Task<IActionResult> TendenciaTickets([FromQuery] int dias = 30) =>
            Json(new { success = true, items = await _avz.TendenciaTicketsAsync(dias) });

        [HttpGet("api/funnel-conversion")]
        public async Task<IActionResult> FunnelConversion([FromQuery] DateTime? desde, [FromQuery] DateTime? hasta) =>
            Json(new { success = true, items = await _avz.FunnelConversionAsync(desde, hasta) });

        [HttpGet("api/tiempo-en-etapa")]
        public async Task<IActionResult> TiempoEnEtapa() =>
            Json(new { success = true, items = await _avz.TiempoEnEtapaAsync() });

        /// <summary>
        /// Defaults to a 60-day window and a zUmbral of 2.0 when the query omits them; both go to
        /// the service unchanged.
        /// </summary>
        [HttpGet("api/anomalias-prospectos")]
        public async Task<IActionResult> AnomaliasProspectos([FromQuery] int dias = 60, [FromQuery] decimal zUmbral = 2.0m) =>
            Json(new { success = true, items = await _avz.AnomaliasProspectosAsync(dias, zUmbral) });

        [HttpGet("api/csat-promedio")]
        public async Task<IActionResult> CsatPromedio([FromQuery] int dias = 30) =>
            Json(new { success = true, csat = await _avz.CsatPromedioAsync(dias) });

        /// <summary>
        /// The only POST action, and it needs a valid antiforgery token, so callers must send the
        /// token along with the request; the service result is returned under registros rather than
        /// items.
        /// </summary>
        [HttpPost("api/snapshot-ahora")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> SnapshotAhora() =>
            Json(new { success = true, registros = await _avz.GenerarSnapshotHoyAsync() });

        /// <summary>
        /// The empty template maps this action to Crm/Reportes itself; the view is given by full
        /// path, so it does not depend on the controller name.
        /// </summary>
        [HttpGet("")]
        public IActionResult Index()
        {
            ViewData["Title"] = "Reportes CRM";
            ViewBag.SubMenu = "CrmReportes";
            return View("~/Views/Crm/Reportes/Index.cshtml");
        }

        [HttpGet("dashboard")]
        public IActionResult Dashboard()
        {
            ViewData["Title"] = "Dashboard Avanzado";
            ViewBag.SubMenu = "CrmReportes";
            return View("~/Views/Crm/Reportes/Dashboard.cshtml");
        }

        [HttpGet("api/pipeline-vendedor")]
        public async Task<IActionResult> PipelineVendedor(
            [FromQuery] DateTime? desde, [FromQuery] DateTime? hasta)
            => Json(new { success = true, items = await _svc.PipelinePorVendedorAsync(desde, hasta) });

        [HttpGet("api/ganados-perdidos-mes")]
        public async Task<IActionResult> GanadosPerdidosMes([FromQuery] int meses = 12)
            => Json(new { success = true, items = await _svc.GanadosPerdidosPorMesAsync(meses) });

        [HttpGet("api/tickets-agente")]
        public async Task<IActionResult> TicketsAgente(
            [FromQuery] DateTime? desde, [FromQuery] DateTime? hasta)
            => Json(new { success = true, items = await _svc.TicketsPorAgenteAsync(desde, hasta) });

        [HttpGet("api/tickets-nivel-estado")]
        public async Task<IActionResult> TicketsNivelEstado()
            => Json(new { success = true, items = await _svc.TicketsPorNivelEstadoAsync() });

        [HttpGet("api/actividades-tipo")]
        public async Task<IActionResult> ActividadesTipo(
            [FromQuery] DateTime? desde, [FromQuery] DateTime? hasta)
            => Json(new { success = true, items = await _svc.ActividadesPorTipoAsync(desde, hasta) });

        [HttpGet("api/forecast-etapa")]
        public async Task<IActionResult> ForecastEtapa()
            => Json(new { success = true, items = await _svc.ForecastPorEtapaAsync() });

        /// <summary>
        /// Unlike the trend endpoints, dias here defaults to 60.
        /// </summary>
        [HttpGet("api/licencias-por-vencer")]
        public async Task<IActionResult> LicenciasPorVencer([FromQuery] int dias = 60)
            => Json(new { success = true, items = await _svc.LicenciasPorVencerAsync(dias) });

        /// <summary>
        /// reporte must exactly match one of the JSON endpoint suffixes. Any other value falls to
        /// the empty default, so the request still gets a valid xlsx with no data rows instead of
        /// an error. Query values a report does not use are ignored; for example, meses only
        /// matters for ganados-perdidos-mes.
        /// </summary>
        [HttpGet("api/exportar/{reporte}")]
        public async Task<IActionResult> Exportar(
            string reporte,
            [FromQuery] DateTime? desde,
            [FromQuery] DateTime? hasta,
            [FromQuery] int meses = 12,
            [FromQuery] int dias = 60)
        {
            // Only the matching arm is evaluated, so each request runs a single service query.
            IEnumerable<object> data = reporte switch
            {
                "pipeline-vendedor"    => await _svc.PipelinePorVendedorAsync(desde, hasta),
                "ganados-perdidos-mes" => await _svc.GanadosPerdidosPorMesAsync(meses),
                "tickets-agente"       => await _svc.TicketsPorAgenteAsync(desde, hasta),
                "tickets-nivel-estado" => await _svc.TicketsPorNivelEstadoAsync(),
                "actividades-tipo"     => await _svc.ActividadesPorTipoAsync(desde, hasta),
                "forecast-etapa"       => await _svc.ForecastPorEtapaAsync(),
                "licencias-por-vencer" => await _svc.LicenciasPorVencerAsync(dias),
                _                      => Enumerable.Empty<object>()
            };

            // The third SaveAs argument is printHeader, so the sheet gets a header row built from
            // the item properties.
            var list = data.ToList();
            var ms   = new System.IO.MemoryStream();
            MiniExcel.SaveAs(ms, list, true, "Sheet1");
            // The stream must be rewound after writing, or File would read from the end and send
            // an empty body.
            ms.Position = 0;

            // Uses the server's local date in yyyy-MM-dd form, so exports of the same report on
            // the same day share a file name.
            var fileName = $"CRM_{reporte}_{DateTime.Now:yyyy-MM-dd}.xlsx";
            return File(ms,
                "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet",
                fileName);
        }
    }
}
