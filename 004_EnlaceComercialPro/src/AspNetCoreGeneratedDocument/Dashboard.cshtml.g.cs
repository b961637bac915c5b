#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_Crm_Reportes_Dashboard), @"mvc.1.0.view", @"/Views/Crm/Reportes/Dashboard.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;

    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Crm/Reportes/Dashboard.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_Crm_Reportes_Dashboard : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            Layout = "~/Views/Shared/_Layout.cshtml";
            WriteLiteral(@"
<style>
    .dash-card { background:#fff; border:1px solid #e2e8f0; border-radius:10px; padding:14px; height:100% }
    .dash-card h6 { font-size:.85rem; font-weight:600; color:#334155; margin-bottom:8px; display:flex; align-items:center; gap:6px }
    .dash-card h6 .kpi { margin-left:auto; font-size:1.1rem; color:#0f172a }
    .chart-wrap { position:relative; height:240px }
    .anomalia-row { display:flex; justify-content:space-between; padding:6px 0; border-bottom:1px solid #f1f5f9; font-size:.85rem }
    .sev-ALTA { color:#dc2626; font-weight:600 }
    .sev-MEDIA { color:#d97706; font-weight:600 }
    .sev-BAJA { color:#0369a1 }
    .csat-big { font-size:2.4rem; font-weight:700; line-height:1 }
    .csat-bar { display:flex; align-items:flex-end; gap:4px; height:100px; padding:8px 0 }
    .csat-bar > span { flex:1; background:#bae6fd; border-radius:4px 4px 0 0; position:relative }
    .csat-bar > span.active { background:#0ea5e9 }
    .csat-bar > span > small { position:absolute; bottom:-18px; left:0; right:0; text-align:center; font-size:.7rem; color:#64748b }
    .funnel-row { display:flex; align-items:center; gap:10px; padding:6px 0 }
    .funnel-bar { flex:1; background:linear-gradient(90deg,#dbeafe 0%,#2563eb 100%); height:24px; border-radius:6px; position:relative; overflow:hidden }
    .funnel-bar span { position:absolute; top:0; left:8px; line-height:24px; color:#fff; font-weight:600; font-size:.8rem }
    .funnel-tasa { font-size:.78rem; color:#64748b; min-width:60px; text-align:right }
</style>

<div class=""container-fluid py-3"">
    <div class=""d-flex justify-content-between align-items-center mb-3"">
        <div>
            <h3 class=""mb-1""><i class=""bi bi-graph-up-arrow text-primary me-2""></i>Dashboard Avanzado</h3>
            <p class=""text-muted mb-0 small"">Tendencias históricas, funnel de conversión, anomalías y satisfacción.</p>
        </div>
        <div class=""d-flex gap-2 align-items-end"">
            <div>
                <label class=""form-label small mb-1"">Período</label>
                <select id=""periodoSel"" class=""form-select form-select-sm"">
                    <option value=""7"">Últimos 7 días</option>
                    <option value=""30"" selected>Últimos 30 días</option>
                    <option value=""60"">Últimos 60 días</option>
                    <option value=""90"">Últimos 90 días</option>
                </select>
            </div>
            <div>
                <button id=""btnRefrescar"" class=""btn btn-sm btn-outline-primary""><i class=""bi bi-arrow-clockwise me-1""></i>Refrescar</button>
            </div>
            <div>
                <button id=""btnSnapshot"" class=""btn btn-sm btn-outline-secondary"" title=""Generar snapshot diario ahora"">
                    <i class=""bi bi-camera me-1""></i>Snapshot
                </button>
            </div>
            <div>
                <a href=""/Crm/Reportes"" class=""btn btn-sm btn-outline-secondary""><i class=""bi bi-table me-1""></i>Reportes detallados</a>
            </div>
        </div>
    </div>

    <div class=""row g-3 mb-3"">
        <!-- Tendencia Pipeline -->
        <div class=""col-lg-8"">
            <div class=""dash-card"">
                <h6><i class=""bi bi-graph-up text-primary""></i>Tendencia valor del pipeline
                    <span class=""kpi"" id=""kpiPipelineActual"">—</span>
                </h6>
                <div class=""chart-wrap""><canvas id=""chartPipeline""></canvas></div>
            </div>
        </div>
        <!-- CSAT -->
        <div class=""col-lg-4"">
            <div class=""dash-card"">
                <h6><i class=""bi bi-emoji-smile text-warning""></i>CSAT promedio</h6>
                <div class=""text-center my-3"">
                    <div class=""csat-big"" id=""csatBig"">—</div>
                    <small class=""text-muted"">de 5 estrellas (<span id=""csatPeriodo"">30</span> días)</small>
                </div>
                <div class=""csat-bar"" id=""csatBar"">
                    <span data-c=""1""><small>😟</small></span>
                    <span data-c=""2""><small>😕</small></span>
                    <span data-c=""3""><small>😐</small></span>
                    <span data-c=""4""><small>🙂</small></span>
                    <span data-c=""5"" class=""active""><small>😀</small></span>
                </div>
            </div>
        </div>
    </div>

    <div class=""row g-3 mb-3"">
        <!-- Tendencia Tickets -->
        <div class=""col-lg-6"">
            <div class=""dash-card"">
                <h6><i class=""bi bi-life-preserver text-info""></i>Tickets abiertos en el tiempo</h6>
                <div class=""chart-wrap""><canvas id=""chartTickets""></canvas></div>
            </div>
        </div>
        <!-- Funnel conversión -->
        <div class=""col-lg-6"">
            <div class=""dash-card"">
                <h6><i class=""bi bi-funnel text-success""></i>Funnel de conversión</h6>
                <div id=""funnelContainer"" class=""mt-2""><div class=""text-muted small"">Cargando...</div></div>
            </div>
        </div>
    </div>

    <div class=""row g-3 mb-3"">
        <!-- Tiempo en etapa -->
        <div class=""col-lg-7"">
            <div class=""dash-card"">
                <h6><i class=""bi bi-stopwatch text-secondary""></i>Tiempo promedio en cada etapa (días)</h6>
                <div class=""chart-wrap""><canvas id=""chartTiempoEtapa""></canvas></div>
            </div>
        </div>
        <!-- Anomalías -->
        <div class=""col-lg-5"">
            <div class=""dash-card"">
                <h6><i class=""bi bi-exclamation-octagon text-danger""></i>Anomalías detectadas</h6>
                <p class=""small text-muted mb-2"">Días donde el flujo de prospectos nuevos se desvía &gt;2σ de la media.</p>
                <div id=""anomaliasContainer"" style=""max-height:280px;overflow-y:auto""><div class=""text-muted small"">Cargando...</div></div>
            </div>
        </div>
    </div>
</div>

");
            DefineSection("Scripts", async() => {
                WriteLiteral("\n    ");
                Write(Html.AntiForgeryToken());
                WriteLiteral(@"
    <script>
        // ─── Helpers ──────────────────────────────────────────
        function getCsrf() { var t = document.querySelector('input[name=""__RequestVerificationToken""]'); return t ? t.value : ''; }
        function money(n) { return new Intl.NumberFormat('es-MX',{style:'currency',currency:'MXN',maximumFractionDigits:0}).format(n||0); }
        function fmtFecha(s) { try { return new Date(s).toLocaleDateString('es-MX',{day:'2-digit',month:'short'}); } catch { return s; } }
        function esc(s) { return String(s == null ? '' : s).replace(/&/g,'&amp;').replace(/</g,'&lt;').replace(/>/g,'&gt;').replace(/""/g,'&quot;').replace(/'/g,'&#39;'); }

        // Charts instances (para destruirlos al refrescar).
        var chartPipeline = null, chartTickets = null, chartTiempoEtapa = null;

        function dias() { return parseInt(document.getElementById('periodoSel').value, 10) || 30; }

        async function cargarTendenciaPipeline() {
            const r = await fetch('/Crm/Reportes/api/tendencia-pipeline?dias=' + dias());
            const d = await r.json();
            if (!d.ok) return;
            const labels = (d.rows||[]).map(p => fmtFecha(p.fecha));
            const data = (d.rows||[]).map(p => p.valor || 0);
            if (data.length > 0) document.getElementById('kpiPipelineActual').textContent = money(data[data.length-1]);

            if (chartPipeline) chartPipeline.destroy();
            chartPipeline = new Chart(document.getElementById('chartPipeline').getContext('2d'), {
                type: 'line',
                data: { labels, datasets: [{
                    label: 'Valor pipeline',
                    data,
                    borderColor: '#2563eb',
                    backgroundColor: 'rgba(37,99,235,.1)',
                    fill: true, tension: .25, pointRadius: 2
                }]},
                options: {
                    responsive: true, maintainAspectRatio: false,
                    plugins: { legend: { display: false }, tooltip: { callbacks: { label: c => money(c.parsed.y) } } },
                    scales: { y: { ticks: { callback: v => money(v) } } }
                }
            });
        }

        async function cargarTendenciaTickets() {
            const r = await fetch('/Crm/Reportes/api/tendencia-tickets?dias=' + dias());
            const d = await r.json();
            if (!d.ok) return;
            const labels = (d.rows||[]).map(p => fmtFecha(p.fecha));
            const data = (d.rows||[]).map(p => p.valor || 0);

            if (chartTickets) chartTickets.destroy();
            chartTickets = new Chart(document.getElementById('chartTickets').getContext('2d'), {
                type: 'bar',
                data: { labels, datasets: [{
                    label: 'Tickets abiertos',
                    data,
                    backgroundColor: '#0ea5e9',
                    borderRadius: 4
                }]},
                options: { responsive: true, maintainAspectRatio: false, plugins: { legend: { display: false } } }
            });
        }

        async function cargarFunnel() {
            const r = await fetch('/Crm/Reportes/api/funnel-conversion');
            const d = await r.json();
            if (!d.ok) return;
            const cont = document.getElementById('funnelContainer');
            if (!d.rows || d.rows.length === 0) { cont.innerHTML = '<div class=""text-muted small"">Sin datos.</div>'; return; }
            const max = Math.max(...d.rows.map(r => r.cantidad), 1);
            cont.innerHTML = d.rows.map(r => {
                const pct = Math.round((r.cantidad/max)*100);
                return `<div class=""funnel-row"">
                    <span class=""small"" style=""min-width:130px"">${esc(r.etapa)}</span>
                    <div class=""funnel-bar"" style=""width:${pct}%""><span>${r.cantidad}</span></div>
                    <span class=""funnel-tasa"">${r.tasaConversion}%</span>
                </div>`;
            }).join('');
        }

        async function cargarTiempoEtapa() {
            const r = await fetch('/Crm/Reportes/api/tiempo-en-etapa');
            const d = await r.json();
            if (!d.ok) return;
            const labels = (d.rows||[]).map(r => r.etapa);
            const data = (d.rows||[]).map(r => r.promedioDias);

            if (chartTiempoEtapa) chartTiempoEtapa.destroy();
            chartTiempoEtapa = new Chart(document.getElementById('chartTiempoEtapa').getContext('2d'), {
                type: 'bar',
                data: { labels, datasets: [{
                    label: 'Días promedio',
                    data,
                    backgroundColor: '#64748b',
                    borderRadius: 4
                }]},
                options: {
                    indexAxis: 'y',
                    responsive: true, maintainAspectRatio: false,
                    plugins: { legend: { display: false }, tooltip: { callbacks: { label: c => c.parsed.x + ' días' } } }
                }
            });
        }

        async function cargarAnomalias() {
            const r = await fetch('/Crm/Reportes/api/anomalias-prospectos?dias=' + Math.max(dias(),60) + '&zUmbral=2.0');
            const d = await r.json();
            if (!d.ok) return;
            const cont = document.getElementById('anomaliasContainer');
            if (!d.rows || d.rows.length === 0) { cont.innerHTML = '<div class=""text-muted small"">Sin anomalías. El flujo de prospectos está dentro de lo normal.</div>'; return; }
            cont.innerHTML = d.rows.map(a => {
                const direccion = a.zScore > 0 ? '↑' : '↓';
                return `<div class=""anomalia-row"">
                    <span>${new Date(a.fecha).toLocaleDateString('es-MX',{day:'2-digit',month:'short',year:'2-digit'})}</span>
                    <span>${a.valor} <span class=""text-muted"">vs ${a.media} media</span></span>
                    <span class=""sev-${a.severidad}"">${direccion} z=${a.zScore}</span>
                </div>`;
            }).join('');
        }

        async function cargarCsat() {
            const d = dias();
            document.getElementById('csatPeriodo').textContent = d;
            const r = await fetch('/Crm/Reportes/api/csat-promedio?dias=' + d);
            const j = await r.json();
            if (!j.ok) return;
            const big = document.getElementById('csatBig');
            const bar = document.getElementById('csatBar');
            const prom = j.promedio;
            if (prom == null) {
                big.textContent = '—';
                bar.querySelectorAll('span').forEach(s => s.classList.remove('active'));
                return;
            }
            big.textContent = Number(prom).toFixed(2);
            bar.querySelectorAll('span').forEach(s => {
                const c = parseInt(s.dataset.c, 10);
                if (c <= Math.round(prom)) s.classList.add('active'); else s.classList.remove('active');
            });
        }

        async function cargarTodo() {
            await Promise.all([
                cargarTendenciaPipeline(),
                cargarTendenciaTickets(),
                cargarFunnel(),
                cargarTiempoEtapa(),
                cargarAnomalias(),
                cargarCsat()
            ]);
        }

        document.getElementById('periodoSel').addEventListener('change', cargarTodo);
        document.getElementById('btnRefrescar').addEventListener('click', cargarTodo);
        document.getElementById('btnSnapshot').addEventListener('click', async () => {
            try {
                const r = await fetch('/Crm/Reportes/api/snapshot-ahora', {
                    method: 'POST',
                    headers: { 'RequestVerificationToken': getCsrf() }
                });
                const d = await r.json();
                if (d.ok) { alert('Snapshot generado. Refrescando dashboard...'); cargarTodo(); }
                else alert('Error generando snapshot.');
            } catch (e) { alert('Error: ' + e.message); }
        });

        // Carga inicial.
        document.addEventListener('DOMContentLoaded', cargarTodo);

        ");
                WriteLiteral("\n    </script>\n");
            }
            );
        }
        #pragma warning restore 1998
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; }
    }
}
#pragma warning restore 1591
