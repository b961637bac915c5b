#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_Crm_Reportes_Index), @"mvc.1.0.view", @"/Views/Crm/Reportes/Index.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;

    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Crm/Reportes/Index.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_Crm_Reportes_Index : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            Layout = "~/Views/Shared/_Layout.cshtml";
            WriteLiteral(@"
<div class=""container-fluid py-4"">
    <div class=""d-flex justify-content-between align-items-center mb-3"">
        <div>
            <h3 class=""mb-1""><i class=""bi bi-bar-chart-steps text-primary me-2""></i>Reportes CRM</h3>
            <p class=""text-muted mb-0 small"">Reportes pre-construidos sobre pipeline, soporte, actividades y licencias. Exportables a Excel.</p>
        </div>
        <div>
            <a href=""/Crm/Reportes/dashboard"" class=""btn btn-outline-primary btn-sm"">
                <i class=""bi bi-graph-up-arrow me-1""></i>Dashboard avanzado
            </a>
        </div>
    </div>

    <!-- Selector de reporte -->
    <div class=""card border-0 shadow-sm mb-3"">
        <div class=""card-body py-3"">
            <div class=""row g-2 align-items-end"">
                <div class=""col-md-4"">
                    <label class=""form-label small fw-bold mb-1"">Reporte</label>
                    <select id=""selReporte"" class=""form-select form-select-sm"">
                        <option value=""pipeline-vendedor"">📊 Pipeline por vendedor</option>
                        <option value=""ganados-perdidos-mes"">📈 Ganados/Perdidos por mes</option>
                        <option value=""tickets-agente"">🎟️ Tickets por agente</option>
                        <option value=""tickets-nivel-estado"">🔢 Tickets por nivel + estado</option>
                        <option value=""actividades-tipo"">📋 Actividades por tipo</option>
                        <option value=""forecast-etapa"">💰 Forecast por etapa</option>
                        <option value=""licencias-por-vencer"">🔑 Licencias por vencer</option>
                    </select>
                </div>
                <div class=""col-md-2 box-fecha"" id=""boxDesde"">
                    <label class=""form-label small fw-bold mb-1"">Desde</label>
                    <input id=""fDesde"" type=""date"" class=""form-control form-control-sm"">
                </div>
                <div class=""col-md-2 box-fecha"" id=""boxHasta"">
                    <label class=""form-label small fw-bold mb-1"">Hasta</label>
                    <input id=""fHasta"" type=""date"" class=""form-control form-control-sm"">
                </div>
                <div class=""col-md-2 box-meses"" id=""boxMeses"" style=""display:none"">
                    <label class=""form-label small fw-bold mb-1"">Últimos N meses</label>
                    <input id=""fMeses"" type=""number"" min=""1"" max=""24"" value=""12"" class=""form-control form-control-sm"">
                </div>
                <div class=""col-md-2 box-dias"" id=""boxDias"" style=""display:none"">
                    <label class=""form-label small fw-bold mb-1"">Días umbral</label>
                    <input id=""fDias"" type=""number"" min=""1"" max=""365"" value=""60"" class=""form-control form-control-sm"">
                </div>
                <div class=""col-md-4 d-flex gap-2 justify-content-end"">
                    <button id=""btnEjecutar"" class=""btn btn-sm btn-primary""><i class=""bi bi-play-fill""></i> Ejecutar</button>
                    <button id=""btnExportar"" class=""btn btn-sm btn-success""><i class=""bi bi-file-earmark-excel""></i> Excel</button>
                </div>
            </div>
        </div>
    </div>

    <div class=""card border-0 shadow-sm"">
        <div class=""card-body p-0"">
            <div class=""table-responsive"">
                <table class=""table table-hover mb-0 align-middle"" id=""tblReporte"">
                    <thead class=""table-light""><tr id=""reporteHead""></tr></thead>
                    <tbody id=""reporteBody""><tr><td class=""text-center py-4 text-muted"">Selecciona un reporte y haz click en ""Ejecutar""</td></tr></tbody>
                </table>
            </div>
        </div>
    </div>
</div>

<script>
document.addEventListener('DOMContentLoaded', function () {
    function esc(s) { return (s == null ? '' : String(s)).replace(/[&<>\""']/g, c => ({'&':'&amp;','<':'&lt;','>':'&gt;','""':'&quot;',""'"":'&#39;'})[c]); }
    function fmt(v) { if (v == null) return ''; if (typeof v === 'number') return new Intl.NumberFormat('es-MX').format(v); return v; }

    // Fecha por defecto: últimos 90 días
    var hoy = new Date();
    var hace90 = new Date(); hace90.setDate(hace90.getDate() - 90);
    document.getElementById('fDesde').value = hace90.toISOString().slice(0, 10);
    document.getElementById('fHasta').value = hoy.toISOString().slice(0, 10);

    // Configuración de qué inputs mostrar por reporte
    var config = {
        'pipeline-vendedor': { fechas: true },
        'ganados-perdidos-mes': { meses: true },
        'tickets-agente': { fechas: true },
        'tickets-nivel-estado': {},
        'actividades-tipo': { fechas: true },
        'forecast-etapa': {},
        'licencias-por-vencer': { dias: true }
    };

    function actualizarFiltros() {
        var r = document.getElementById('selReporte').value;
        var c = config[r] || {};
        document.getElementById('boxDesde').style.display = c.fechas ? '' : 'none';
        document.getElementById('boxHasta').style.display = c.fechas ? '' : 'none';
        document.getElementById('boxMeses').style.display = c.meses ? '' : 'none';
        document.getElementById('boxDias').style.display = c.dias ? '' : 'none';
    }

    function buildQs() {
        var r = document.getElementById('selReporte').value;
        var c = config[r] || {};
        var qs = '';
        if (c.fechas) qs += 'desde=' + document.getElementById('fDesde').value + '&hasta=' + document.getElementById('fHasta').value;
        if (c.meses) qs += 'meses=' + document.getElementById('fMeses').value;
        if (c.dias) qs += 'dias=' + document.getElementById('fDias').value;
        return qs;
    }

    async function ejecutar() {
        var r = document.getElementById('selReporte').value;
        var qs = buildQs();
        var thead = document.getElementById('reporteHead');
        var tbody = document.getElementById('reporteBody');
        thead.innerHTML = '';
        tbody.innerHTML = '<tr><td class=""text-center py-4 text-muted""><span class=""spinner-border spinner-border-sm me-2""></span>Cargando...</td></tr>';
        try {
            var resp = await fetch('/Crm/Reportes/api/' + r + (qs ? '?' + qs : ''));
            var d = await resp.json();
            if (!d.ok || !d.rows.length) {
                tbody.innerHTML = '<tr><td class=""text-center py-4 text-muted"">Sin datos.</td></tr>';
                return;
            }
            // Construir headers desde la primera fila
            var headers = Object.keys(d.rows[0]);
            thead.innerHTML = headers.map(h => '<th class=""ps-3 text-uppercase small text-muted"">' + esc(h) + '</th>').join('');
            tbody.innerHTML = d.rows.map(row => '<tr>' + headers.map(h => {
                var v = row[h];
                var cls = (typeof v === 'number') ? ' class=""text-end pe-3""' : ' class=""ps-3""';
                return '<td' + cls + '>' + esc(fmt(v)) + '</td>';
            }).join('') + '</tr>').join('');
        } catch (e) {
            tbody.innerHTML = '<tr><td class=""text-center py-4 text-danger"">Error: ' + esc(e.message) + '</td></tr>';
        }
    }

    function exportar() {
        var r = document.getElementById('selReporte').value;
        var qs = buildQs();
        window.location.href = '/Crm/Reportes/api/exportar/' + r + (qs ? '?' + qs : '');
    }

    document.getElementById('selReporte').addEventListener('change', actualizarFiltros);
    document.getElementById('btnEjecutar').addEventListener('click', ejecutar);
    document.getElementById('btnExportar').addEventListener('click', exportar);

    actualizarFiltros();
    ejecutar();
});
</script>
");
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
