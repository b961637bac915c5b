#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_Crm_Dashboard_Index), @"mvc.1.0.view", @"/Views/Crm/Dashboard/Index.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line default
    using global::System;
    using global::System.Collections.Generic;
    using global::System.Linq;
    using global::System.Threading.Tasks;
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;
    #nullable restore
#line 1 "C:\inetpub\wwwroot\EnlaceComercialPro\Views\_ViewImports.cshtml"
using EnlaceComercialPro;

#line default
#line hidden
    #nullable disable
    #nullable restore
#line 2 "C:\inetpub\wwwroot\EnlaceComercialPro\Views\_ViewImports.cshtml"
using EnlaceComercialPro.Models;

#line default
#line hidden
    #nullable disable
    #nullable restore
#line 3 "C:\inetpub\wwwroot\EnlaceComercialPro\Views\_ViewImports.cshtml"

#line default
#line hidden
    #nullable disable
    #nullable restore
#line 4 "C:\inetpub\wwwroot\EnlaceComercialPro\Views\_ViewImports.cshtml"
using EnlaceComercialPro.Services;

#line default
#line hidden
    #nullable disable
    #nullable restore
#line 5 "C:\inetpub\wwwroot\EnlaceComercialPro\Views\_ViewImports.cshtml"
using Microsoft.AspNetCore.Html;

#line default
#line hidden
    #nullable disable
    #nullable restore
#line 6 "C:\inetpub\wwwroot\EnlaceComercialPro\Views\_ViewImports.cshtml"
using System.Net.Http;

#line default
#line hidden
    #nullable disable
    #nullable restore
#line 7 "C:\inetpub\wwwroot\EnlaceComercialPro\Views\_ViewImports.cshtml"
using System.Security.Claims;

#line default
#line hidden
    #nullable disable
    #nullable restore
#line 8 "C:\inetpub\wwwroot\EnlaceComercialPro\Views\_ViewImports.cshtml"

#line default
#line hidden
    #nullable disable
    #nullable restore
#line 9 "C:\inetpub\wwwroot\EnlaceComercialPro\Views\_ViewImports.cshtml"
using System.Text.Json;

#line default
#line hidden
    #nullable disable
    #nullable restore
#line 10 "C:\inetpub\wwwroot\EnlaceComercialPro\Views\_ViewImports.cshtml"
using EnlaceSuite.Shared;

#line default
#line hidden
    #nullable disable
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Crm/Dashboard/Index.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable restore
    internal sealed class Views_Crm_Dashboard_Index : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    #nullable disable
    {
        #pragma warning disable 1998
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line 2 "C:\inetpub\wwwroot\EnlaceComercialPro\Views\Crm\Dashboard\Index.cshtml"
  
    Layout = "~/Views/Shared/_Layout.cshtml";

#line default
#line hidden
#nullable disable
            WriteLiteral(@"
<style>
    .kpi-card { border: 1px solid #e2e8f0; border-radius: 12px; padding: 1rem 1.25rem; background: #fff; transition: all .2s; }
    .kpi-card:hover { transform: translateY(-2px); box-shadow: 0 10px 25px rgba(0,0,0,.06); }
    .kpi-label { font-size: .7rem; font-weight: 700; color: #64748b; text-transform: uppercase; letter-spacing: .6px; }
    .kpi-value { font-size: 1.6rem; font-weight: 700; color: #0f172a; margin-top: 4px; }
    .kpi-icon { width: 38px; height: 38px; border-radius: 10px; display: inline-flex; align-items: center; justify-content: center; font-size: 1.1rem; }
    .chart-card { background: #fff; border: 1px solid #e2e8f0; border-radius: 12px; padding: 1rem 1.25rem; }
    .chart-card h6 { font-weight: 700; color: #0f172a; }
    .chart-container { position: relative; height: 280px; }
</style>

<div class=""container-fluid py-4"">
    <div class=""d-flex justify-content-between align-items-center mb-3"">
        <div>
            <h3 class=""mb-1""><i class=""bi bi-bar-chart-line text-primary ");
            WriteLiteral(@"me-2""></i>Dashboard CRM</h3>
            <p class=""text-muted mb-0 small"">Visión consolidada de pipeline, soporte y actividades.</p>
        </div>
        <button id=""btnRefrescar"" class=""btn btn-sm btn-outline-secondary""><i class=""bi bi-arrow-clockwise me-1""></i>Refrescar</button>
    </div>

    <!-- Banner de error si el endpoint falla o Chart.js no está disponible -->
    <div id=""dashError"" class=""alert alert-warning d-none mb-3"" role=""alert"">
        <i class=""bi bi-exclamation-triangle me-1""></i>
        <span id=""dashErrorMsg""></span>
    </div>

    <!-- ═══ KPIs ═══ -->
    <div class=""row g-3 mb-4"">
        <div class=""col-md-3 col-6""><div class=""kpi-card"">
            <span class=""kpi-icon bg-primary bg-opacity-10 text-primary""><i class=""bi bi-people""></i></span>
            <div class=""kpi-label mt-2"">Total Prospectos</div>
            <div class=""kpi-value"" id=""kpiProspectos"">—</div>
        </div></div>
        <div class=""col-md-3 col-6""><div class=""kpi-card"">
            <span class=""kpi-ico");
            WriteLiteral(@"n bg-warning bg-opacity-10 text-warning""><i class=""bi bi-graph-up-arrow""></i></span>
            <div class=""kpi-label mt-2"">Pipeline Activo</div>
            <div class=""kpi-value text-warning"" id=""kpiPipelineValor"">—</div>
        </div></div>
        <div class=""col-md-3 col-6""><div class=""kpi-card"">
            <span class=""kpi-icon bg-success bg-opacity-10 text-success""><i class=""bi bi-currency-dollar""></i></span>
            <div class=""kpi-label mt-2"">Forecast Ponderado</div>
            <div class=""kpi-value text-success"" id=""kpiForecast"">—</div>
        </div></div>
        <div class=""col-md-3 col-6""><div class=""kpi-card"">
            <span class=""kpi-icon bg-info bg-opacity-10 text-info""><i class=""bi bi-trophy""></i></span>
            <div class=""kpi-label mt-2"">Ganado (30d)</div>
            <div class=""kpi-value text-info"" id=""kpiGanadoValor"">—</div>
            <div class=""small text-muted""><span id=""kpiGanadoCount"">0</span> oportunidades</div>
        </div></div>

        <div class=""col-md-3 ");
            WriteLiteral(@"col-6""><div class=""kpi-card"">
            <span class=""kpi-icon bg-danger bg-opacity-10 text-danger""><i class=""bi bi-ticket-detailed""></i></span>
            <div class=""kpi-label mt-2"">Tickets Abiertos</div>
            <div class=""kpi-value text-danger"" id=""kpiTicketsAbiertos"">—</div>
        </div></div>
        <div class=""col-md-3 col-6""><div class=""kpi-card"">
            <span class=""kpi-icon bg-success bg-opacity-10 text-success""><i class=""bi bi-check-circle""></i></span>
            <div class=""kpi-label mt-2"">Resueltos Hoy</div>
            <div class=""kpi-value text-success"" id=""kpiResueltosHoy"">—</div>
        </div></div>
        <div class=""col-md-3 col-6""><div class=""kpi-card"">
            <span class=""kpi-icon bg-primary bg-opacity-10 text-primary""><i class=""bi bi-list-task""></i></span>
            <div class=""kpi-label mt-2"">Actividades Pendientes</div>
            <div class=""kpi-value text-primary"" id=""kpiActPendientes"">—</div>
        </div></div>
        <div class=""col-md-3 col-6""><div cla");
            WriteLiteral(@"ss=""kpi-card"">
            <span class=""kpi-icon bg-danger bg-opacity-10 text-danger""><i class=""bi bi-exclamation-triangle""></i></span>
            <div class=""kpi-label mt-2"">Actividades Vencidas</div>
            <div class=""kpi-value text-danger"" id=""kpiActVencidas"">—</div>
        </div></div>
    </div>

    <!-- ═══ Gráficas ═══ -->
    <div class=""row g-3"">
        <div class=""col-md-6"">
            <div class=""chart-card"">
                <h6><i class=""bi bi-funnel me-1""></i>Pipeline por etapa</h6>
                <div class=""chart-container""><canvas id=""chartPipeline""></canvas></div>
            </div>
        </div>
        <div class=""col-md-6"">
            <div class=""chart-card"">
                <h6><i class=""bi bi-ticket me-1""></i>Tickets por estado</h6>
                <div class=""chart-container""><canvas id=""chartTickets""></canvas></div>
            </div>
        </div>
        <div class=""col-md-7"">
            <div class=""chart-card"">
                <h6><i class=""bi bi-calendar-week me-1"">");
            WriteLiteral(@"</i>Actividades últimos 7 días</h6>
                <div class=""chart-container""><canvas id=""chartActividades""></canvas></div>
            </div>
        </div>
        <div class=""col-md-5"">
            <div class=""chart-card"">
                <h6><i class=""bi bi-award me-1""></i>Top vendedores (12 meses)</h6>
                <div class=""chart-container"">
                    <table class=""table table-sm align-middle small mt-1"" id=""tblTopVendedores"">
                        <thead class=""table-light""><tr><th>#</th><th>Vendedor</th><th class=""text-end"">Ganados</th><th class=""text-end"">Valor</th></tr></thead>
                        <tbody><tr><td colspan=""4"" class=""text-center text-muted"">Cargando...</td></tr></tbody>
                    </table>
                </div>
            </div>
        </div>
    </div>
</div>

<script>
document.addEventListener('DOMContentLoaded', function () {
    var chartPipeline, chartTickets, chartActividades;
    function esc(s) { return (s == null ? '' : String(s)).replace(/[");
            WriteLiteral(@"&<>\""']/g, c => ({'&':'&amp;','<':'&lt;','>':'&gt;','""':'&quot;',""'"":'&#39;'})[c]); }
    function fmtMoney(n) { return new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN', maximumFractionDigits:0}).format(n || 0); }
    function fmtMoneyShort(n) { if (!n) return '$0'; return new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN', maximumFractionDigits:0, notation:'compact'}).format(n); }
    function colorEtapa(e) { return ({NUEVO:'#94a3b8',EN_CONTACTO:'#3b82f6',EN_NEGOCIACION:'#f59e0b',GANADO:'#10b981',PERDIDO:'#ef4444'})[e] || '#64748b'; }
    function colorEstado(e) {
        if (e === 'CERRADO' || e === 'CANCELADO' || e === 'RESUELTO') return '#10b981';
        if (e === 'EN_PROCESO' || e === 'EN_PROGRESO') return '#3b82f6';
        return '#94a3b8';
    }

    function mostrarError(msg) {
        var box = document.getElementById('dashError');
        document.getElementById('dashErrorMsg').textContent = msg;
        box.classList.remove('d-none');
    }
    function ocultarError(");
            WriteLiteral(@") { document.getElementById('dashError').classList.add('d-none'); }
    function setText(id, v) { var el = document.getElementById(id); if (el) el.textContent = (v == null ? 0 : v); }

    async function cargar() {
        ocultarError();
        if (typeof Chart === 'undefined') {
            mostrarError('Chart.js no se cargó. Verifica que el layout incluya la librería en el head.');
            return;
        }
        var d;
        try {
            var r = await fetch('/Crm/Dashboard/api/data');
            if (!r.ok) { mostrarError('El servidor respondió ' + r.status + '. Revisa el log de ECP.'); return; }
            d = await r.json();
        } catch (e) {
            mostrarError('No se pudo conectar al servidor: ' + e.message);
            return;
        }
        if (!d.ok) mostrarError(d.error || 'El servidor devolvió un error. Mostrando datos disponibles.');

        var data = d.data || {};
        var kpis = data.kpis || {};

        // KPIs (con defaults para no romper si faltan)
        s");
            WriteLiteral(@"etText('kpiProspectos', kpis.totalProspectos);
        document.getElementById('kpiPipelineValor').textContent = fmtMoneyShort(kpis.pipelineValor);
        document.getElementById('kpiForecast').textContent = fmtMoneyShort(kpis.pipelineForecast);
        document.getElementById('kpiGanadoValor').textContent = fmtMoneyShort(kpis.valorGanadoUltimoMes);
        setText('kpiGanadoCount', kpis.ganadosUltimoMes);
        setText('kpiTicketsAbiertos', kpis.ticketsAbiertos);
        setText('kpiResueltosHoy', kpis.ticketsResueltosHoy);
        setText('kpiActPendientes', kpis.actividadesPendientes);
        setText('kpiActVencidas', kpis.actividadesVencidas);

        data.pipelinePorEtapa = data.pipelinePorEtapa || [];
        data.ticketsPorEstado = data.ticketsPorEstado || [];
        data.actividadesPorDia = data.actividadesPorDia || [];
        data.topVendedores = data.topVendedores || [];

        // Pipeline por etapa (donut)
        if (chartPipeline) chartPipeline.destroy();
        chartPipeline = new Char");
            WriteLiteral(@"t(document.getElementById('chartPipeline'), {
            type: 'doughnut',
            data: {
                labels: data.pipelinePorEtapa.map(e => e.etapa),
                datasets: [{
                    data: data.pipelinePorEtapa.map(e => e.conteo),
                    backgroundColor: data.pipelinePorEtapa.map(e => colorEtapa(e.etapa))
                }]
            },
            options: { plugins: { legend: { position: 'right' } }, maintainAspectRatio: false }
        });

        // Tickets por estado (donut)
        if (chartTickets) chartTickets.destroy();
        chartTickets = new Chart(document.getElementById('chartTickets'), {
            type: 'doughnut',
            data: {
                labels: data.ticketsPorEstado.map(e => e.estado),
                datasets: [{
                    data: data.ticketsPorEstado.map(e => e.conteo),
                    backgroundColor: data.ticketsPorEstado.map(e => colorEstado(e.estado))
                }]
            },
            options: { plugins: ");
            WriteLiteral(@"{ legend: { position: 'right' } }, maintainAspectRatio: false }
        });

        // Actividades últimos 7 días (bar)
        if (chartActividades) chartActividades.destroy();
        chartActividades = new Chart(document.getElementById('chartActividades'), {
            type: 'bar',
            data: {
                labels: data.actividadesPorDia.map(d => d.dia),
                datasets: [{ label: 'Actividades', data: data.actividadesPorDia.map(d => d.conteo), backgroundColor: '#3b82f6' }]
            },
            options: { plugins: { legend: { display: false } }, maintainAspectRatio: false, scales: { y: { beginAtZero: true, ticks: { precision: 0 } } } }
        });

        // Top vendedores
        var tbody = document.querySelector('#tblTopVendedores tbody');
        if (!data.topVendedores.length) {
            tbody.innerHTML = '<tr><td colspan=""4"" class=""text-center text-muted"">Sin ganados en el último año.</td></tr>';
        } else {
            tbody.innerHTML = data.topVendedores.map((v, i");
            WriteLiteral(@") => `
                <tr>
                    <td><strong>${i + 1}</strong></td>
                    <td>${esc(v.vendedor)}</td>
                    <td class=""text-end""><span class=""badge bg-success"">${v.ganados}</span></td>
                    <td class=""text-end fw-semibold"">${fmtMoneyShort(v.valor)}</td>
                </tr>`).join('');
        }
    }

    document.getElementById('btnRefrescar').addEventListener('click', cargar);
    cargar();
});
</script>
");
        }
        #pragma warning restore 1998
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IModelExpressionProvider ModelExpressionProvider { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IUrlHelper Url { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IViewComponentHelper Component { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IJsonHelper Json { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; }
    }
}
#pragma warning restore 1591
