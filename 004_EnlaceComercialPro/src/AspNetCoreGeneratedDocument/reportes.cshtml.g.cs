#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_reportes), @"mvc.1.0.view", @"/Modulos/Facturacion/Views/ReportesPage.cshtml")]

namespace AspNetCoreGeneratedDocument
{
    #line hidden
    using global::System;
    using global::System.Collections.Generic;
    using global::System.Linq;
    using global::System.Threading.Tasks;
    using global::Microsoft.AspNetCore.Builder;
    using global::Microsoft.AspNetCore.Hosting;
    using global::Microsoft.AspNetCore.Http;
    using global::Microsoft.AspNetCore.Routing;
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;
#nullable restore
#line 1 "C:\EnlaceComercialPro\EnlaceSuite.UI\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
    using Microsoft.AspNetCore.Mvc.Razor;
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/reportes.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable restore
    internal sealed class Views_EnlaceComercialPro_reportes : Microsoft.AspNetCore.Mvc.Razor.RazorPage<object>
    #nullable disable
    {
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<object> Html { get; private set; } = default!;
        #nullable disable
        #pragma warning disable 1998
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line 2 "C:\EnlaceComercialPro\EnlaceSuite.UI\Views\EnlaceComercialPro\reportes.cshtml"
  
    Layout = Context.Request.Headers["X-Requested-With"] == "XMLHttpRequest" ? null : "~/Views/Shared/_Layout.cshtml";
    ViewData["Title"] = "Reportes y Análisis";
    ViewData["Subtitle"] = "Análisis ejecutivo de facturación, cobranza y operación — datos en vivo desde BriteVex.";
    ViewData["MenuActivo"] = "Reportes";

#line default
#line hidden
#nullable disable

            WriteLiteral(@"
<div class=""container-fluid p-0"">
    <div id=""contenidoSistema"">

        <!-- KPIs ejecutivos (cards) -->
        <div class=""row g-3 mb-4"" id=""kpiCards"">
            <div class=""col-md-3"">
                <div class=""premium-card border-0 border-start border-primary border-4 shadow-sm"">
                    <div class=""card-body py-3"">
                        <p class=""small text-muted mb-1 fw-bold text-uppercase""><i class=""bi bi-cash-stack me-1""></i> Facturado (30d)</p>
                        <h4 class=""fw-bold text-primary mb-0"" id=""kpiTotal"">—</h4>
                        <small class=""text-muted"" id=""kpiNumFacturas"">—</small>
                    </div>
                </div>
            </div>
            <div class=""col-md-3"">
                <div class=""premium-card border-0 border-start border-info border-4 shadow-sm"">
                    <div class=""card-body py-3"">
                        <p class=""small text-muted mb-1 fw-bold text-uppercase""><i class=""bi bi-receipt-cutoff me-1""></i> IVA Traslad");
            WriteLiteral(@"ado</p>
                        <h4 class=""fw-bold text-info mb-0"" id=""kpiIva"">—</h4>
                        <small class=""text-muted"">Solo informativo</small>
                    </div>
                </div>
            </div>
            <div class=""col-md-3"">
                <div class=""premium-card border-0 border-start border-warning border-4 shadow-sm"">
                    <div class=""card-body py-3"">
                        <p class=""small text-muted mb-1 fw-bold text-uppercase""><i class=""bi bi-hourglass-split me-1""></i> Saldo por Cobrar</p>
                        <h4 class=""fw-bold text-warning mb-0"" id=""kpiSaldo"">—</h4>
                        <small class=""text-muted"" id=""kpiClientes"">—</small>
                    </div>
                </div>
            </div>
            <div class=""col-md-3"">
                <div class=""premium-card border-0 border-start border-success border-4 shadow-sm"">
                    <div class=""card-body py-3");
            WriteLiteral(@""">
                        <p class=""small text-muted mb-1 fw-bold text-uppercase""><i class=""bi bi-bar-chart-line me-1""></i> Ticket Promedio</p>
                        <h4 class=""fw-bold text-success mb-0"" id=""kpiTicket"">—</h4>
                        <small class=""text-muted"" id=""kpiCanceladas"">—</small>
                    </div>
                </div>
            </div>
        </div>

        <!-- Tabs de reportes -->
        <div class=""premium-card shadow-sm border-0"">
            <div class=""card-body p-0"">
                <ul class=""nav nav-tabs nav-fill"" id=""tabsReportes"" role=""tablist"">
                    <li class=""nav-item""><a class=""nav-link active"" data-bs-toggle=""tab"" href=""#tabMes""><i class=""bi bi-calendar3 me-1""></i> Por Mes</a></li>
                    <li class=""nav-item""><a class=""nav-link"" data-bs-toggle=""tab"" href=""#tabClientes""><i class=""bi bi-people me-1""></i> Top Clientes</a></li>
                    <li class=""nav-item""><a class=""nav-link"" data-bs-toggle=""tab"" href=""#tabProductos""><i class=""bi bi-box me-1""></i> Top Productos</a></li>
    ");
            WriteLiteral(@"                <li class=""nav-item""><a class=""nav-link"" data-bs-toggle=""tab"" href=""#tabLimbo""><i class=""bi bi-exclamation-triangle me-1""></i> CFDIs en Limbo</a></li>
                    <li class=""nav-item""><a class=""nav-link"" data-bs-toggle=""tab"" href=""#tabAging""><i class=""bi bi-hourglass me-1""></i> Aging CxC</a></li>
                </ul>

                <div class=""tab-content p-4"">

                    <!-- Por Mes -->
                    <div class=""tab-pane fade show active"" id=""tabMes"">
                        <div class=""d-flex justify-content-between align-items-center mb-3"">
                            <h6 class=""fw-bold m-0""><i class=""bi bi-graph-up text-primary me-2""></i>Facturado por Mes (12 meses)</h6>
                            <button class=""btn btn-sm btn-outline-secondary"" onclick=""cargarPorMes()""><i class=""bi bi-arrow-clockwise""></i> Refrescar</button>
                        </div>
                        <div style=""position: relative; height: 220px; max-height: 220px;"">
              ");
            WriteLiteral(@"              <canvas id=""chartMes""></canvas>
                        </div>
                        <div class=""table-responsive mt-3"">
                            <table class=""table table-hover table-sm align-middle"">
                                <thead class=""table-light"">
                                    <tr><th>Año</th><th>Mes</th><th class=""text-end"">SubTotal</th><th class=""text-end"">IVA</th><th class=""text-end"">Total</th></tr>
                                </thead>
                                <tbody id=""tblMes""><tr><td colspan=""5"" class=""text-center py-3 text-muted"">Cargando...</td></tr></tbody>
                            </table>
                        </div>
                    </div>

                    <!-- Top Clientes -->
                    <div class=""tab-pane fade"" id=""tabClientes"">
                        <div class=""d-flex justify-content-between align-items-center mb-3"">
                            <h6 class=""fw-bold m-0""><i class=""bi bi-trophy text-warning me-2""></i>Top 20 ");
            WriteLiteral(@"Clientes (últimos 365 días)</h6>
                            <button class=""btn btn-sm btn-outline-secondary"" onclick=""cargarClientes()""><i class=""bi bi-arrow-clockwise""></i> Refrescar</button>
                        </div>
                        <div class=""row g-3"">
                            <div class=""col-lg-5"">
                                <div style=""position: relative; height: 360px; max-height: 360px;"">
                                    <canvas id=""chartClientes""></canvas>
                                </div>
                            </div>
                            <div class=""col-lg-7"">
                                <div class=""table-responsive"" style=""max-height: 360px; overflow-y: auto;"">
                                    <table class=""table table-hover table-sm align-middle mb-0"">
                                        <thead class=""table-light sticky-top"">
                                            <tr><th>#</th><th>Cliente</th><th class=""");
            WriteLiteral(@"text-end"">Facturado</th><th class=""text-end"">Fact.</th><th class=""text-end"">Ticket</th></tr>
                                        </thead>
                                        <tbody id=""tblClientes""><tr><td colspan=""5"" class=""text-center py-3 text-muted"">Cargando...</td></tr></tbody>
                                    </table>
                                </div>
                            </div>
                        </div>
                    </div>

                    <!-- Top Productos -->
                    <div class=""tab-pane fade"" id=""tabProductos"">
                        <div class=""d-flex justify-content-between align-items-center mb-3"">
                            <h6 class=""fw-bold m-0""><i class=""bi bi-box-seam text-success me-2""></i>Top 20 Productos Vendidos</h6>
                            <button class=""btn btn-sm btn-outline-secondary"" onclick=""cargarProductos()""><i class=""bi bi-arrow-clockwise""></i> Refrescar</button>
                        </div>
                        <div class=""row g-3"">
                 ");
            WriteLiteral(@"           <div class=""col-lg-5"">
                                <div style=""position: relative; height: 360px; max-height: 360px;"">
                                    <canvas id=""chartProductos""></canvas>
                                </div>
                            </div>
                            <div class=""col-lg-7"">
                                <div class=""table-responsive"" style=""max-height: 360px; overflow-y: auto;"">
                                    <table class=""table table-hover table-sm align-middle mb-0"">
                                        <thead class=""table-light sticky-top"">
                                            <tr><th>#</th><th>Clave</th><th>Descripción</th><th class=""text-end"">Cant.</th><th class=""text-end"">Importe</th></tr>
                                        </thead>
                                        <tbody id=""tblProductos""><tr><td colspan=""5"" class=""text-center py-3 text-muted"">Cargando...</td></tr></tbody>
                                    </table>
");
            WriteLiteral(@"                                </div>
                            </div>
                        </div>
                    </div>

                    <!-- CFDIs en Limbo -->
                    <div class=""tab-pane fade"" id=""tabLimbo"">
                        <div class=""d-flex justify-content-between align-items-center mb-3"">
                            <h6 class=""fw-bold m-0""><i class=""bi bi-exclamation-octagon text-danger me-2""></i>CFDIs sin Timbrar (1 a 30 días de antigüedad)</h6>
                            <button class=""btn btn-sm btn-outline-secondary"" onclick=""cargarLimbo()""><i class=""bi bi-arrow-clockwise""></i> Refrescar</button>
                        </div>
                        <div class=""alert alert-info py-2 small""><i class=""bi bi-info-circle me-1""></i> Documentos con <code>CFDStatusID &ne; 3</code> y sin <code>CFDIFolioFiscal</code>. Si quedan >24h aquí, hay un problema con el PAC o el CSD.</div>
                        <div class=""table-responsive"">
                            <table c");
            WriteLiteral(@"lass=""table table-hover table-sm align-middle"">
                                <thead class=""table-light"">
                                    <tr><th>ID</th><th>Cliente</th><th>Fecha</th><th>Concepto</th><th>Estatus</th><th>Módulo</th><th class=""text-end"">Total</th><th class=""text-end"">Días</th></tr>
                                </thead>
                                <tbody id=""tblLimbo""><tr><td colspan=""8"" class=""text-center py-3 text-muted"">Cargando...</td></tr></tbody>
                            </table>
                        </div>
                    </div>

                    <!-- Aging CxC -->
                    <div class=""tab-pane fade"" id=""tabAging"">
                        <div class=""d-flex justify-content-between align-items-center mb-3"">
                            <h6 class=""fw-bold m-0""><i class=""bi bi-clock-history text-warning me-2""></i>Aging de Cuentas por Cobrar (Top 50 deudores)</h6>
                            <button class=""btn btn-sm btn-outline-secondary"" onclick=""cargarAg");
            WriteLiteral(@"ing()""><i class=""bi bi-arrow-clockwise""></i> Refrescar</button>
                        </div>
                        <div class=""table-responsive"">
                            <table class=""table table-hover table-sm align-middle"">
                                <thead class=""table-light"">
                                    <tr><th>#</th><th>Cliente</th><th class=""text-end text-success"">0-30 días</th><th class=""text-end text-info"">31-60</th><th class=""text-end text-warning"">61-90</th><th class=""text-end text-danger"">90+</th><th class=""text-end fw-bold"">Total</th><th class=""text-end"">Max Días</th></tr>
                                </thead>
                                <tbody id=""tblAging""><tr><td colspan=""8"" class=""text-center py-3 text-muted"">Cargando...</td></tr></tbody>
                            </table>
                        </div>
                    </div>

                </div>
            </div>
        </div>

    </div>
</div>

<script src=""https://cdn.jsdelivr.net/npm/chart.js@4.4.0/d");
            WriteLiteral(@"ist/chart.umd.min.js""></script>
<script>
    const fmt = (n, max=2) => (n === null || n === undefined) ? '—' : new Intl.NumberFormat('es-MX', { minimumFractionDigits: max, maximumFractionDigits: max }).format(n);
    const money = n => '$' + fmt(n);
    const esc = s => String(s ?? '').replace(/[&<>""']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '""': '&quot;', ""'"": '&#39;' }[c]));
    const meses = ['Ene','Feb','Mar','Abr','May','Jun','Jul','Ago','Sep','Oct','Nov','Dic'];
    let chartMes, chartClientes, chartProductos;

    async function cargarKpis() {
        try {
            const r = await fetch('/api/reportes/kpis?dias=30');
            if (!r.ok) throw new Error('HTTP ' + r.status);
            const k = await r.json();
            document.getElementById('kpiTotal').textContent = money(k.totalFacturado);
            document.getElementById('kpiNumFacturas').textContent = (k.numFacturas || 0) + ' facturas';
            document.getElementById('kpiIva').textContent = money(k.ivaTotal);
            document.getElementById('kpiSaldo').textContent = money(k.saldoPorCobrar);
            document.getElementById('kpiClientes').textContent ");
            WriteLiteral(@"= (k.numClientes || 0) + ' clientes';
            document.getElementById('kpiTicket').textContent = money(k.ticketPromedio);
            document.getElementById('kpiCanceladas').textContent = (k.numCanceladas || 0) + ' canceladas';
        } catch (e) {
            console.warn('kpis', e);
            ['kpiTotal','kpiIva','kpiSaldo','kpiTicket'].forEach(id => document.getElementById(id).textContent = 'Sin datos');
        }
    }

    async function cargarPorMes() {
        try {
            const r = await fetch('/api/reportes/facturado-por-mes?aniosAtras=1');
            const rows = await r.json();
            const labels = rows.map(x => `${meses[parseInt(x.periodMonth)-1] || x.periodMonth} ${x.periodYear}`);
            const datos = rows.map(x => x.total);
            if (chartMes) chartMes.destroy();
            chartMes = new Chart(document.getElementById('chartMes'), {
                type: 'bar', data: { labels, datasets: [{ label: 'Facturado', data: datos, backgroundColor: 'rgba(13,110,253,.6)' }]");
            WriteLiteral(@" },
                options: { responsive: true, maintainAspectRatio: false, plugins: { legend: { display: false } }, scales: { y: { ticks: { callback: v => money(v) } } } }
            });
            document.getElementById('tblMes').innerHTML = rows.length === 0
                ? '<tr><td colspan=""5"" class=""text-center py-3 text-muted"">Sin facturas en el periodo</td></tr>'
                : rows.map(x => `<tr><td>${x.periodYear}</td><td>${meses[parseInt(x.periodMonth)-1] || x.periodMonth}</td><td class=""text-end"">${money(x.subTotal)}</td><td class=""text-end text-muted"">${money(x.iva)}</td><td class=""text-end fw-bold"">${money(x.total)}</td></tr>`).join('');
        } catch (e) { console.error(e); document.getElementById('tblMes').innerHTML = '<tr><td colspan=""5"" class=""text-center py-3 text-danger"">Error: ' + e.message + '</td></tr>'; }
    }

    async function cargarClientes() {
        try {
            const r = await fetch('/api/reportes/top-clientes?top=20&dias=365');
            const rows = await r.");
            WriteLiteral(@"json();
            if (chartClientes) chartClientes.destroy();
            chartClientes = new Chart(document.getElementById('chartClientes'), {
                type: 'bar', data: { labels: rows.map(x => x.cliente?.substring(0,25) || ''), datasets: [{ label: 'Facturado', data: rows.map(x => x.facturado), backgroundColor: 'rgba(255,193,7,.7)' }] },
                options: { indexAxis: 'y', responsive: true, maintainAspectRatio: false, plugins: { legend: { display: false } }, scales: { x: { ticks: { callback: v => money(v) } } } }
            });
            document.getElementById('tblClientes').innerHTML = rows.length === 0
                ? '<tr><td colspan=""5"" class=""text-center py-3 text-muted"">Sin datos</td></tr>'
                : rows.map((x,i) => `<tr><td class=""text-muted"">${i+1}</td><td class=""fw-bold"">${esc(x.cliente)}</td><td class=""text-end"">${money(x.facturado)}</td><td class=""text-end text-muted"">${esc(x.numFacturas)}</td><td class=""text-end"">${money(x.ticketPromedio)}</td></tr>`).join('');
        } ca");
            WriteLiteral(@"tch (e) { console.error(e); document.getElementById('tblClientes').innerHTML = '<tr><td colspan=""5"" class=""text-center py-3 text-danger"">Error: ' + e.message + '</td></tr>'; }
    }

    async function cargarProductos() {
        try {
            const r = await fetch('/api/reportes/top-productos?top=20');
            const rows = await r.json();
            if (chartProductos) chartProductos.destroy();
            chartProductos = new Chart(document.getElementById('chartProductos'), {
                type: 'bar', data: { labels: rows.map(x => (x.description || '').substring(0,22) || x.productKey || ''), datasets: [{ label: 'Importe', data: rows.map(x => x.importe), backgroundColor: 'rgba(25,135,84,.6)' }] },
                options: { indexAxis: 'y', responsive: true, maintainAspectRatio: false, plugins: { legend: { display: false } }, scales: { x: { ticks: { callback: v => money(v) } } } }
            });
            document.getElementById('tblProductos').innerHTML = rows.length === 0
                ? '<");
            WriteLiteral(@"tr><td colspan=""5"" class=""text-center py-3 text-muted"">Sin datos</td></tr>'
                : rows.map((x,i) => `<tr><td class=""text-muted"">${i+1}</td><td><code>${esc(x.productKey || '')}</code></td><td>${esc(x.description || '')}</td><td class=""text-end"">${fmt(x.cantidad, 3)}</td><td class=""text-end fw-bold"">${money(x.importe)}</td></tr>`).join('');
        } catch (e) { console.error(e); document.getElementById('tblProductos').innerHTML = '<tr><td colspan=""5"" class=""text-center py-3 text-danger"">Error: ' + e.message + '</td></tr>'; }
    }

    async function cargarLimbo() {
        try {
            const r = await fetch('/api/reportes/cfdis-en-limbo?diasMin=1&diasMax=30');
            const rows = await r.json();
            document.getElementById('tblLimbo').innerHTML = rows.length === 0
                ? '<tr><td colspan=""8"" class=""text-center py-3 text-success""><i class=""bi bi-check-circle me-1""></i> Sin documentos pendientes — todos timbrados.</td></tr>'
                : rows.map(x => {
                    co");
            WriteLiteral(@"nst f = new Date(x.dateDocument).toLocaleDateString('es-MX');
                    const badge = x.diasAntiguedad > 7 ? 'bg-danger' : x.diasAntiguedad > 1 ? 'bg-warning text-dark' : 'bg-secondary';
                    return `<tr><td><small>${esc(x.documentID)}</small></td><td>${esc(x.officialName || '')}</td><td><small>${esc(f)}</small></td><td><small>${esc(x.title || '')}</small></td><td><span class=""badge bg-light text-dark"">${esc(x.cfdStatus || 'desconocido')}</span></td><td><small class=""text-muted"">${esc(x.moduleName || '')}</small></td><td class=""text-end"">${money(x.total)}</td><td class=""text-end""><span class=""badge ${badge}"">${esc(x.diasAntiguedad)}d</span></td></tr>`;
                }).join('');
        } catch (e) { console.error(e); document.getElementById('tblLimbo').innerHTML = '<tr><td colspan=""8"" class=""text-center py-3 text-danger"">Error: ' + e.message + '</td></tr>'; }
    }

    async function cargarAging() {
        try {
            const r = await fetch('/api/reportes/aging-cxc?top=50');
            const rows = await r.j");
            WriteLiteral(@"son();
            document.getElementById('tblAging').innerHTML = rows.length === 0
                ? '<tr><td colspan=""8"" class=""text-center py-3 text-success""><i class=""bi bi-check-circle me-1""></i> Sin facturas con saldo pendiente.</td></tr>'
                : rows.map((x,i) => `<tr>
                    <td class=""text-muted"">${i+1}</td>
                    <td class=""fw-bold"">${esc(x.cliente)}</td>
                    <td class=""text-end text-success"">${money(x.dias_0_30)}</td>
                    <td class=""text-end text-info"">${money(x.dias_31_60)}</td>
                    <td class=""text-end text-warning"">${money(x.dias_61_90)}</td>
                    <td class=""text-end text-danger"">${money(x.dias_Mas_90)}</td>
                    <td class=""text-end fw-bold"">${money(x.total)}</td>
                    <td class=""text-end""><span class=""badge ${x.maxDias > 90 ? 'bg-danger' : x.maxDias > 60 ? 'bg-warning text-dark' : 'bg-secondary'}"">${esc(x.maxDias)}d</span></td>
                </tr>`).join('');
        } catc");
            WriteLiteral(@"h (e) { console.error(e); document.getElementById('tblAging').innerHTML = '<tr><td colspan=""8"" class=""text-center py-3 text-danger"">Error: ' + e.message + '</td></tr>'; }
    }

    function _initReportes() {
        cargarKpis();

        // Mapeo ?tab= → href del tab + función de carga
        const tabMap = {
            'mes':       { href: '#tabMes',       load: cargarPorMes,    pre: true },
            'clientes':  { href: '#tabClientes',  load: cargarClientes },
            'productos': { href: '#tabProductos', load: cargarProductos },
            'limbo':     { href: '#tabLimbo',     load: cargarLimbo,     markEl: 'tblLimbo' },
            'aging':     { href: '#tabAging',     load: cargarAging,     markEl: 'tblAging' }
        };

        const params = new URLSearchParams(window.location.search);
        const tabParam = (params.get('tab') || '').toLowerCase();
        const initialTab = tabMap[tabParam];

        if (initialTab) {
            // Activar el tab vía Bootstrap
            const link =");
            WriteLiteral(@" document.querySelector(`#tabsReportes a[href=""${initialTab.href}""]`);
            if (link) {
                new bootstrap.Tab(link).show();
                initialTab.load();
                if (initialTab.markEl) document.getElementById(initialTab.markEl).dataset.loaded = '1';
            } else {
                cargarPorMes(); // fallback
            }
        } else {
            cargarPorMes(); // default = Resumen Ejecutivo
        }

        // Lazy-load al cambiar de tab manualmente
        document.querySelectorAll('#tabsReportes a').forEach(t => t.addEventListener('shown.bs.tab', e => {
            const target = e.target.getAttribute('href');
            if (target === '#tabClientes' && !chartClientes) cargarClientes();
            else if (target === '#tabProductos' && !chartProductos) cargarProductos();
            else if (target === '#tabLimbo' && !document.getElementById('tblLimbo').dataset.loaded) { cargarLimbo(); document.getElementById('tblLimbo').dataset.loaded = '1'; }
            else");
            WriteLiteral(@" if (target === '#tabAging' && !document.getElementById('tblAging').dataset.loaded) { cargarAging(); document.getElementById('tblAging').dataset.loaded = '1'; }
        }));
    }

    if (document.readyState === 'loading') document.addEventListener('DOMContentLoaded', _initReportes);
    else setTimeout(_initReportes, 100);
</script>
");
        }
        #pragma warning restore 1998
    }
}
#pragma warning restore 1591
