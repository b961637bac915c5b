/*
 * Renders the monthly business dashboard as a Razor page. The server-side part reads the metrics
 * object, the chart points and the selected month and year from ViewBag, falling back to empty
 * objects and the current date. It writes KPI cards, goal progress bars, a month-by-month table, a
 * client ranking and a recommendation block. The same figures are also embedded as
 * invariant-culture numbers in data attributes and script variables, so the browser can redraw the
 * sales card and build the Chart.js line chart and gauges without another request. The Scripts
 * section reloads the page for a new period, and its detail functions share one Bootstrap modal,
 * one table body and one chart variable, each resetting them before fetching JSON.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_Index), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/Index.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    using Microsoft.AspNetCore.Mvc.TagHelpers;
#nullable restore
#line 1 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\_ViewImports.cshtml"
using EnlaceComercialPro;

#line default
#line hidden
#nullable disable
#nullable restore
#line 2 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\_ViewImports.cshtml"
using EnlaceComercialPro.Models;

#line default
#line hidden
#nullable disable
#nullable restore
#line 3 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\_ViewImports.cshtml"
using EnlaceComercialPro.Services;

#line default
#line hidden
#nullable disable
#nullable restore
#line 4 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\_ViewImports.cshtml"
using Microsoft.AspNetCore.Http;

#line default
#line hidden
#nullable disable
    /// <summary>
    /// The identifier metadata maps the view path to this class, so the MVC view engine resolves
    /// the path under Views to this page type when a controller returns the view by that path or
    /// name.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/Index.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_EnlaceComercialPro_Index : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #pragma warning disable 1998
        /// <summary>
        /// Writes the page strictly in document order. It sets the layout and view data, reads
        /// ViewBag into locals, and registers the Styles and HeaderActions sections. It then writes
        /// the body (KPI rows, chart canvases, monthly table, ranking, recommendations, modal
        /// shell) with server values placed inside literal markup, and finally registers the
        /// Scripts section. Sections are only registered here; where their content lands in the
        /// final HTML is decided by the layout page set on the first statement.
        /// </summary>
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line 1 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
  
    // The layout page is chosen per view. Removing this line would leave the page without the
    // shared shell, and the defined sections would then have nowhere to render.
    Layout = "~/Views/Shared/_Layout.cshtml";
    // Title and subtitle travel to the layout through ViewData, which the layout renders with, so
    // the key strings are the contract between the two pages.
    ViewData["Title"] = "Panel de Inteligencia";
    ViewData["Subtitle"] = "Monitoreo de ingresos, cobranza, salud financiera y cumplimiento fiscal.";
    // MenuActivo is set to the literal "Inicio"; whatever reads it compares against this exact
    // string, so renaming either side breaks the menu highlight silently rather than with an
    // error.
    ViewData["MenuActivo"] = "Inicio";

#line default
#line hidden
#nullable disable
#nullable restore
#line 7 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
       
    // Each lookup combines an 'as' cast with '??', so a ViewBag entry that is missing or of
    // another type becomes an empty DashboardMetrics or an empty list instead of null. Later
    // markup can then dereference metricas and its properties without guarding every access.
    var metricas = ViewBag.Metricas as EnlaceComercialPro.Models.DashboardMetrics ?? new EnlaceComercialPro.Models.DashboardMetrics();
    // The chart points are serialized into the script further down; an empty list serializes as []
    // and the chart code then skips drawing the main chart entirely.
    var grafica = ViewBag.Grafica as IEnumerable<EnlaceComercialPro.Models.ChartDataPoint> ?? new List<EnlaceComercialPro.Models.ChartDataPoint>();
    var recientes = ViewBag.Recientes as IEnumerable<EnlaceComercialPro.Models.MovimientoReciente> ?? new List<EnlaceComercialPro.Models.MovimientoReciente>();
    
    // ViewBag is dynamic, so this coalescing happens at run time: when the controller left
    // MesSeleccionado or AnioSeleccionado unset, the server clock's current month and year are
    // used. The browser's period script may still redirect to a stored period before the user sees
    // anything.
    int mesActual = ViewBag.MesSeleccionado ?? DateTime.Now.Month;
    int anioActual = ViewBag.AnioSeleccionado ?? DateTime.Now.Year;
    // Builds the yyyy-MM text that an HTML month input accepts as its value; D2 pads single-digit
    // months, so year 2024 with month 3 gives "2024-03". The browser code later splits this very
    // value on '-' to rebuild the anio and mes query parameters, so the format must stay exactly
    // this.
    string periodoSettled = $"{anioActual}-{mesActual:D2}";

#line default
#line hidden
#nullable disable
WriteLiteral("\r\n");
            // Registers the Styles section. The custom properties declared under :root
            // (--p-accent, --p-success, --p-danger, --p-warning and others) feed the inline styles
            // on the KPI cards, and toggleVentasNetas reassigns the sales card back to them. The
            // .group-header.expanded rule rotates the chevron that toggleGroup flags, and
            // .sticky-thead keeps the modal's header row visible while its table scrolls inside
            // the 450 px .table-responsive box.
            DefineSection("Styles", async() => {
                WriteLiteral(@"
    <style>
        :root {
            --p-bg: #f8fafc;
            --p-card: #ffffff;
            --p-border: #e2e8f0;
            --p-accent: #6366f1; /* Saas Indigo */
            --p-success: #10b981;
            --p-danger: #ef4444;
            --p-warning: #f59e0b;
            --p-text: #1e293b;
            --p-text-muted: #64748b;
        }

        .main-content {
            background-color: var(--p-bg) !important;
            padding: 2.5rem !important;
            color: var(--p-text);
        }

        .premium-dashboard-card {
            background: white;
            border-radius: 20px;
            border: 1px solid var(--p-border);
            box-shadow: 0 4px 6px -1px rgba(0, 0, 0, 0.05), 0 2px 4px -2px rgba(0, 0, 0, 0.05);
        }

        /* ── Header & Filter ── */
        .dash-header {
            display: flex;
            justify-content: space-between;
            align-items: center;
            margin-bottom: 2rem;
            flex-wrap: wrap;
            gap: 1rem;
        }
        .header-info h2 { font-weight: 800; letter-spacing: -0.5px; margin-bottom: 0.25rem; }
        .filter-box {
            background: white;
            padding: 0.5rem 1rem;
            border-radius: 12px;
            box-shadow: 0 1px 3px rgba(0,0,0,0.05);
            border: 1px solid var(--p-border);
            display: flex;
            align-items: center;
            gap: 10px;
        }
        .btn-icon-sm {
            width: 28px; height: 28px;
            border-radius: 50%;
            border: none;
            background: white;
            display: flex; align-items: center; justify-content: center;
            transition: all 0.2s cubic-bezier(0.4, 0, 0.2, 1);
            box-shadow: 0 2px 5px rgba(0,0,0,0.05);
        }
        .btn-icon-sm:hover {
            background: var(--p-accent);
            color: white !important;
            transform: scale(1.1);
            box-shadow: 0 4px 12px rgba(99, 102, 241, 0.2);
        }
        .btn-icon-sm:hover i { color: white !important; }
        
        .kpi-row {
            display: grid;
            grid-template-columns: repeat(auto-fit, minmax(240px, 1fr));
            gap: 1rem;
            margin-bottom: 1.5rem;
        }

        .kpi-content { position: relative; z-index: 10; }

        .kpi-icon {
            width: 46px; height: 46px;
            border-radius: 12px;
            display: flex; align-items: center; justify-content: center;
            font-size: 1.2rem;
            background: #f8fafc;
            border: 1px solid var(--p-border);
        }
        
        .kpi-value {
            font-size: 1.7rem; font-weight: 800;
            line-height: 1; letter-spacing: -.04em;
            margin: .4rem 0 .15rem;
        }

        .kpi-label {
            font-size: .68rem; font-weight: 700;
            text-transform: uppercase; letter-spacing: .07em;
            color: var(--p-text-muted);
        }

        .kpi-bar { height: 3px; width: 100%; border-radius: 3px 3px 0 0; position: absolute; top: 0; left: 0; }

        .kpi-card { 
            background: white; position: relative;
            box-shadow: 0 1px 3px rgba(0,0,0,.06);
            overflow: hidden;
        }
        
        .kpi-compound-main { 
            flex: 1.3; padding: 1.25rem; display: flex; flex-direction: column; 
            align-items: flex-start; justify-content: center; cursor: pointer; 
            border-right: 1px solid #f1f5f9; background: linear-gradient(135deg, var(--p-blue) 0%, #334155 100%);
            color: white !important;
            position: relative;
        }
        .kpi-compound-main .kpi-label { color: rgba(255,255,255,0.7); font-size: .65rem; }
        .kpi-compound-main .kpi-value { color: white; font-size: 1.7rem; margin-top: .2rem; }

        .kpi-compound-footer { flex: 1; display: flex; flex-direction: column; background: #fafbfc; }
        .kpi-compound-sub { 
            flex: 1; padding: .6rem 1rem; display: flex; align-items: center; gap: .75rem; cursor: pointer;
            transition: background 0.2s; border-bottom: 1px solid #f1f5f9;
        }
        .kpi-compound-sub:last-child { border-bottom: none; }
        .kpi-compound-sub:hover { background: #f8fafc; }

        .kpi-sub-icon-box {
            width: 32px; height: 32px; border-radius: 10px; display: flex; align-items: center; 
            justify-content: center; font-size: .95rem;
        }

        @media (max-width: 1200px) {
            .kpi-compound { grid-column: span 1; flex-direction: column; }
            .kpi-compound-main { border-right: none; border-bottom: 1px solid #f1f5f9; padding: 1rem; }
        }
        .kpi-sub { font-size: 0.75rem; color: var(--p-text-muted); margin-top: 0.5rem; }

        /* ── Charts ── */
        .chart-grid { display: grid; grid-template-columns: 2fr 1fr; gap: 1.5rem; margin-bottom: 2.5rem; }
        .chart-card { background: white; border-radius: 16px; border: 1px solid var(--p-border); padding: 1.5rem; }
        .chart-header { font-weight: 700; font-size: 0.95rem; margin-bottom: 1.5rem; display: flex; align-items: center; justify-content: space-between; }
        
        .canvas-wrapper { position: relative; width: 100%; height: 300px; }
        .doughnut-wrapper { position: relative; width: 100%; height: 260px; }

        /* ── Lower Section (60/40) ── */
        .lower-grid { display: grid; grid-template-columns: 3fr 2fr; gap: 1.5rem; }
        .lower-card { background: white; border-radius: 16px; border: 1px solid var(--p-border); padding: 1.5rem; }

        /* Custom Table */
        .p-table { width: 100%; border-collapse: separate; border-spacing: 0; }
        .p-table th { padding: 1rem; font-size: 0.75rem; font-weight: 700; color: var(--p-text-muted); border-bottom: 1px solid var(--p-border); text-transform: uppercase; }
        .p-table td { padding: 1rem; font-size: 0.85rem; border-bottom: 1px solid #f1f5f9; vertical-align: middle; }
        .p-table tr:last-child td { border-bottom: none; }

        /* Top Clients Ranking */
        .rank-container { max-height: 500px; overflow-y: auto; padding-right: 10px; }
        .rank-item { 
            display: flex; flex-direction: column; gap: 4px; margin-bottom: 0.4rem; padding: 0.6rem 0.75rem;
            border-radius: 10px; cursor: pointer; transition: all 0.2s ease;
        }
        .rank-item:hover { background-color: #f8fafc; transform: translateX(5px); }
        .rank-info { display: flex; justify-content: space-between; font-size: 0.7rem; font-weight: 800; color: #64748b; text-transform: uppercase; letter-spacing: 0.2px; }
        .rank-amount { font-size: 0.85rem; font-weight: 800; }
        .progress-bar-container { height: 6px; background: #f1f5f9; border-radius: 10px; overflow: hidden; margin-top: 2px; }
        .progress-bar-fill { height: 100%; border-radius: 10px; transition: width 1.2s cubic-bezier(0.4, 0, 0.2, 1); }
        .progress-bar-fill.bg-sales { background: #3b82f6; }
        .progress-bar-fill.bg-cr { background: #10b981; }

        .badge-p { padding: 4px 10px; border-radius: 8px; font-size: 0.7rem; font-weight: 700; }
        .badge-success { background: #dcfce7; color: #166534; }
        .badge-warning { background: #fef3c7; color: #92400e; }

        .lower-grid { display: grid; grid-template-columns: 2fr 1fr; gap: 1.5rem; }
        @media (max-width: 1200px) {
            .lower-grid { grid-template-columns: 1fr; }
        }

        /* Sticky Header for Modal Table */
        .sticky-thead th {
            position: sticky;
            top: 0;
            background: #f8fafc !important;
            z-index: 20;
            box-shadow: 0 1px 0 rgba(0,0,0,0.05);
        }
        .table-responsive { max-height: 450px; overflow-y: auto; }
        .group-header { cursor: pointer; transition: background 0.2s; }
        .group-header:hover { background-color: #f1f5f9 !important; }
        .group-header i.fa-chevron-right { transition: transform 0.3s; }
        .group-header.expanded i.fa-chevron-right { transform: rotate(90deg); }

        /* Resizable Modal */
        .modal-resizable .modal-content {
            resize: both;
            overflow: hidden;
            min-width: 600px;
            min-height: 400px;
        }
        .modal-resizable .modal-dialog {
            max-width: fit-content !important;
        }
        .resizer-handle {
            position: absolute;
            right: 5px;
            bottom: 5px;
            width: 15px;
            height: 15px;
            cursor: nwse-resize;
            color: var(--p-text-muted);
            opacity: 0.5;
            pointer-events: none;
        }
        /* Fixed Dashboard Tiles */
        .dashboard-grid { display: flex; flex-wrap: wrap; gap: 1.5rem; width: 100%; align-items: stretch; }
        .dashboard-tile { position: relative; flex-grow: 1; min-width: 300px; }
        
        .tile-w-100 { flex-basis: 100%; }
        .tile-w-75 { flex-basis: 74%; }
        .tile-w-50 { flex-basis: 49%; }
        .tile-w-33 { flex-basis: 32%; }
    </style>
");
            }
            );
// Plain newline between the Styles and HeaderActions section registrations.
WriteLiteral("\r\n");
            // Registers HeaderActions, the period selector. The year, month and home buttons call
            // cambiarAnio, cambiarMes and irMesActual from the Scripts section, and every one of
            // those ends in cambiarPeriodo. A period change is therefore always a full page reload
            // with new anio and mes query values, never an in-place refresh of the cards.
            DefineSection("HeaderActions", async() => {
                WriteLiteral(@"
    <div class=""filter-box shadow-sm border-0 py-1 px-2 d-flex align-items-center gap-1"" style=""background: rgba(255,255,255,0.9); border-radius: 30px;"">
        <button class=""btn btn-icon-sm hover-scale me-1"" onclick=""cambiarAnio(-1)"" title=""Año Anterior"">
            <i class=""fa fa-angles-left text-primary opacity-75 small""></i>
        </button>
        <button class=""btn btn-icon-sm hover-scale me-1"" onclick=""cambiarMes(-1)"" title=""Mes Anterior"">
            <i class=""fa fa-chevron-left text-primary opacity-75 small""></i>
        </button>
        <button class=""btn btn-icon-sm hover-scale me-2"" onclick=""irMesActual()"" title=""Ir a Hoy/Mes Actual"">
            <i class=""fa fa-home text-primary opacity-75 small""></i>
        </button>
        
        <div class=""d-flex align-items-center gap-1 ps-2 border-start ms-2"">
            <span class=""small fw-bold text-muted text-uppercase"" style=""font-size: 0.6rem; letter-spacing: 0.5px;""><i class=""fa fa-calendar-alt me-1""></i> Periodo:</span>
            <input type=""month"" id=""periodoGlobal"" class=""form-control form-control-sm border-0 fw-bold bg-transparent p-0 shadow-none text-primary"" 
                   style=""width: 110px; font-size: 0.95rem; cursor: pointer;""");
                // The month input's value attribute is filled from periodoSettled, so after each
                // reload it shows the period the server rendered. The period-based detail
                // functions read mes and anio back from this same input, which keeps the modals
                // consistent with the figures on the cards.
                BeginWriteAttribute("value", "\r\n                   value=\"", 13373, "\"", 13416, 1);
#nullable restore
#line 296 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
// The formatted period is written as an encoded attribute value; since it contains only digits and
// a hyphen the encoding leaves it unchanged.
WriteAttributeValue("", 13401, periodoSettled, 13401, 15, false);

#line default
#line hidden
#nullable disable
                EndWriteAttribute();
                // onchange fires when the user picks a month in the native picker and hands the
                // yyyy-MM value straight to cambiarPeriodo; clearing the input produces an empty
                // value, which cambiarPeriodo ignores.
                WriteLiteral(" onchange=\"cambiarPeriodo(this.value)\" />\r\n        </div>\r\n\r\n        <button class=\"btn btn-icon-sm hover-scale ms-1\" onclick=\"cambiarMes(1)\" title=\"Mes Siguiente\">\r\n            <i class=\"fa fa-chevron-right text-primary opacity-75 small\"></i>\r\n        </button>\r\n        <button class=\"btn btn-icon-sm hover-scale ms-1\" onclick=\"cambiarAnio(1)\" title=\"Año Siguiente\">\r\n            <i class=\"fa fa-angles-right text-primary opacity-75 small\"></i>\r\n        </button>\r\n    </div>\r\n");
            }
            );
            // Opens the dashboard grid. Each tile is a flex item of .dashboard-grid; tile-w-100
            // sets a full-width basis, so tiles stack one per row, while the 300 px minimum width
            // from .dashboard-tile applies on narrow screens.
            WriteLiteral("\r\n<!-- El título y el subtítulo ya los pone el Layout -->\r\n\r\n<!-- Draggable Container -->\r\n<div id=\"main-dashboard-grid\" class=\"dashboard-grid mt-2\">\r\n    \r\n    <!-- TILE: KPIs Principales -->\r\n    <div class=\"dashboard-tile tile-w-100\" id=\"tile-kpis\">\r\n");
#nullable restore
#line 317 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
            // The audit alert is written only when sales of this period that were cancelled in a
            // later period add up to more than zero; at zero nothing is written and the KPI row
            // follows directly, so the page layout shifts by one banner depending on the data.
            if (metricas.VentasCanceladasMesSiguiente > 0)
            {

#line default
#line hidden
#nullable disable
                // Clicking anywhere on the alert calls verDetalleFraude, which opens the shared
                // modal with the same late cancellations listed and grouped by client.
                WriteLiteral("            <div class=\"alert alert-danger d-flex align-items-center mb-3 shadow-sm border-0 border-start border-5 border-danger\" role=\"alert\" style=\"border-radius: 0.5rem; cursor: pointer;\" onclick=\"verDetalleFraude()\">\r\n                <div class=\"bg-danger bg-opacity-10 p-2 rounded-circle me-3\">\r\n                    <i class=\"fa fa-triangle-exclamation text-danger fa-lg\"></i>\r\n                </div>\r\n                <div style=\"flex: 1;\">\r\n                    <h6 class=\"alert-heading mb-1 fw-bold text-danger\" style=\"font-size: 0.95rem;\">Alerta de Auditoría: Ventas Canceladas a Destiempo</h6>\r\n                    <p class=\"mb-0 text-dark\" style=\"font-size: 0.85rem;\">Se detectaron <strong>");
#nullable restore
#line 322 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                                                                                                                  // C2 formats with the server thread's current
                                                                                                                                                                                                  // culture, so the currency symbol, grouping and
                                                                                                                                                                                                  // decimal separator of every card value depend on
                                                                                                                                                                                                  // the culture configured for the request, not on a
                                                                                                                                                                                                  // fixed locale.
                                                                                                                                                                                                  Write(metricas.VentasCanceladasMesSiguiente.ToString("C2"));

#line default
#line hidden
#nullable disable
                WriteLiteral("</strong> en ventas de este periodo que fueron canceladas en un periodo posterior. <span class=\"text-decoration-underline text-danger fw-bold ms-1\">Haz clic para investigar</span></p>\r\n                </div>\r\n            </div>\r\n");
#nullable restore
#line 325 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
            }

#line default
#line hidden
#nullable disable
            // The main sales card stores gross and net totals for month and year plus the goal as
            // data attributes. toggleVentasNetas reads these to swap the displayed figures without
            // any request, so they must hold raw numbers rather than formatted currency.
            WriteLiteral(@"
        <!-- KPIs Row -->
        <div class=""kpi-row"">
            <!-- Ventas del Mes -->
            <div class=""kpi-card premium-card p-3 position-relative"" id=""cardVentasMain""
                 data-brutas-mes=""");
#nullable restore
#line 331 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                            // InvariantCulture writes a dot decimal separator with no grouping, so
                            // 1234.5 appears as "1234.5" and the browser's parseFloat reads the
                            // exact value. A culture-formatted string such as "1.234,50" would be
                            // read by parseFloat as 1.234.
                            Write(metricas.VentasMes.ToString(System.Globalization.CultureInfo.InvariantCulture));

#line default
#line hidden
#nullable disable
            WriteLiteral("\" \r\n                 data-netas-mes=\"");
#nullable restore
#line 332 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                            // Net month sales, used when the switch is on; toggleVentasNetas asks
                            // for the attribute by the exact name data-netas-mes.
                            Write(metricas.VentasNetasMes.ToString(System.Globalization.CultureInfo.InvariantCulture));

#line default
#line hidden
#nullable disable
            WriteLiteral("\" \r\n                 data-brutas-anio=\"");
#nullable restore
#line 333 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                            // Gross year total, shown in the 'Año' line while the switch is off.
                            Write(metricas.VentasAño.ToString(System.Globalization.CultureInfo.InvariantCulture));

#line default
#line hidden
#nullable disable
            WriteLiteral("\" \r\n                 data-netas-anio=\"");
#nullable restore
#line 334 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                            // Net year total, swapped into the 'Año' line when the switch is on.
                            Write(metricas.VentasNetasAño.ToString(System.Globalization.CultureInfo.InvariantCulture));

#line default
#line hidden
#nullable disable
            WriteLiteral("\"\r\n                 data-meta=\"");
#nullable restore
#line 335 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                       // The month goal. The browser recalculates the goal percentage from it only
                       // when it parses to a number greater than zero.
                       Write(metricas.MetaVentasMes.ToString(System.Globalization.CultureInfo.InvariantCulture));

#line default
#line hidden
#nullable disable
            // The switch container sits absolutely in the card's top corner with z-index 10, above
            // the clickable content layer set to z-index 5, and stops the click from bubbling
            // further up the card. The checkbox starts unchecked, matching the gross figures
            // written below.
            WriteLiteral(@""">
                
                <div class=""position-absolute top-0 end-0 p-2 me-1 mt-1"" style=""z-index: 10;"" onclick=""event.stopPropagation();"">
                    <div class=""form-check form-switch"" title=""Activar para ver Ventas Netas (Restando Notas de Crédito)"">
                        <input class=""form-check-input"" type=""checkbox"" id=""switchVentasNetas"" onchange=""toggleVentasNetas(this)"" style=""cursor:pointer;"" onclick=""event.stopPropagation();"">
                    </div>
                </div>

                <div class=""kpi-bar"" style=""background:var(--p-accent)"" id=""kpiBarVentas""></div>
                <div class=""d-flex align-items-start gap-3 pt-1 kpi-content"" onclick=""verDetalleVentas()"" style=""cursor: pointer; position: relative; z-index: 5;"">
                    <div class=""kpi-icon"" style=""background:var(--p-accent-lt)"" id=""kpiIconVentas"">
                        <i class=""fa fa-file-invoice-dollar"" style=""color:var(--p-accent)"" id=""kpiIconInnerVentas""></i>
                 ");
            // lblVentasValue, lblVentasTitle and the icon ids written here are the hooks
            // toggleVentasNetas uses to replace the text and recolour the card.
            WriteLiteral("   </div>\r\n                    <div style=\"flex:1;\">\r\n                        <div class=\"kpi-value text-dark\" id=\"lblVentasValue\">");
#nullable restore
#line 350 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                        // The card starts with gross month sales, consistent
                                                                        // with the unchecked switch; the first toggle
                                                                        // replaces this text with the formatted net figure.
                                                                        Write(metricas.VentasMes.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</div>\r\n                        <div class=\"kpi-label\" id=\"lblVentasTitle\">Ventas del Mes</div>\r\n                        \r\n");
#nullable restore
#line 352 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                         // The goal block is written only when the goal is positive, which also
                         // keeps the division below away from a zero divisor. Without a goal the
                         // percentage label, the bar and their ids are simply absent from the
                         // page, and the browser-side recalculation checks for them before
                         // touching anything.
                         if (metricas.MetaVentasMes > 0)
                        {
                            // Percentage of goal as a decimal: 75,000 of sales against a 100,000
                            // goal gives 75; sales beyond the goal give values above 100, e.g.
                            // 130,000 gives 130.
                            decimal pctV = (metricas.VentasMes / metricas.MetaVentasMes) * 100;
                            // Bar colour bands, tested from the top: 100 and above is success, 75
                            // to under 100 primary, 40 to under 75 warning, below 40 danger. So 75
                            // gives bg-primary and 39.9 gives bg-danger. toggleVentasNetas repeats
                            // these same thresholds in the browser, so changing one side alone
                            // would make the card change colour when toggled.
                            string colorV = pctV >= 100 ? "bg-success" : (pctV >= 75 ? "bg-primary" : (pctV >= 40 ? "bg-warning" : "bg-danger"));
                            // Same thresholds as the bar, mapped to text classes for the
                            // percentage label, so the label and bar always fall in the same band.
                            string textColorV = pctV >= 100 ? "text-success" : (pctV >= 75 ? "text-primary" : (pctV >= 40 ? "text-warning" : "text-danger"));

#line default
#line hidden
#nullable disable
            // containerVentasProgreso wraps the goal caption, the percentage label and the thin
            // five-pixel bar under the sales figure.
            WriteLiteral(@"                            <div class=""mt-2 w-100"" id=""containerVentasProgreso"">
                                <div class=""d-flex justify-content-between align-items-center mb-1"">
                                    <span class=""small fw-bold text-muted"" style=""font-size: 0.65rem;"" id=""lblVentasMeta"">");
#nullable restore
#line 360 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                                  // The caption only tells whether the goal was
                                                                                                                  // entered by hand or derived; the "+15%" is display
                                                                                                                  // text, and the goal amount itself arrives already
                                                                                                                  // computed in MetaVentasMes.
                                                                                                                  Write(metricas.MetaVentasManual ? "Meta Fija" : "Meta (Histórico +15%)");

#line default
#line hidden
#nullable disable
            WriteLiteral(": ");
#nullable restore
#line 360 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                                                                                             // The goal amount follows the caption in the same C2
                                                                                                                                                                             // culture formatting as the sales figure above it.
                                                                                                                                                                             Write(metricas.MetaVentasMes.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</span>\r\n                                    <span");
            // The class attribute is assembled from pieces: two literal classes and the computed
            // text colour, each later piece written with a leading space so the result reads like
            // "small fw-bolder text-primary".
            BeginWriteAttribute("class", " class=\"", 18381, "\"", 18413, 3);
            WriteAttributeValue("", 18389, "small", 18389, 5, true);
            WriteAttributeValue(" ", 18394, "fw-bolder", 18395, 10, true);
#nullable restore
#line 361 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
// The computed colour class comes from the band chosen above; it is encoded as an attribute value,
// which leaves these plain class names untouched.
WriteAttributeValue(" ", 18404, textColorV, 18405, 8, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(" style=\"font-size: 0.65rem;\" id=\"lblVentasPct\">");
#nullable restore
#line 361 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                                                           // F0 rounds to a whole number for display only: 74.6
                                                                                                                                           // shows as "75", while the colours were picked from
                                                                                                                                           // the unrounded 74.6, which lies in the warning
                                                                                                                                           // band. Label and colour can therefore seem to
                                                                                                                                           // disagree right at a threshold.
                                                                                                                                           Write(pctV.ToString("F0"));

#line default
#line hidden
#nullable disable
            // The progress track is a Bootstrap progress element; the inner bar's class, width and
            // ARIA values are assembled next from the computed percentage.
            WriteLiteral("%</span>\r\n                                </div>\r\n                                <div class=\"progress\" style=\"height: 5px;\">\r\n                                    <div");
            BeginWriteAttribute("class", " class=\"", 18654, "\"", 18684, 2);
            WriteAttributeValue("", 18662, "progress-bar", 18662, 12, true);
#nullable restore
#line 362 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
// The bar's background class is the band chosen for the percentage, e.g. bg-warning for 50.
WriteAttributeValue(" ", 18674, colorV, 18675, 9, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(" role=\"progressbar\"");
            BeginWriteAttribute("style", " style=\"", 18704, "\"", 18759, 3);
            WriteAttributeValue("", 18712, "width:", 18712, 6, true);
            // The width is clamped at 100, so a goal exceeded by 30% draws a full bar instead of a
            // 130% width that would spill past the track.
            WriteAttributeValue(" ", 18718, 
#nullable restore
#line 362 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
    pctV > 100 ? 100 : pctV

#line default
#line hidden
#nullable disable
            , 18719, 38, false);
            // The literal "%;" completes the inline declaration, producing for example "width:
            // 75%;".
            WriteAttributeValue("", 18757, "%;", 18757, 2, true);
            EndWriteAttribute();
            BeginWriteAttribute("aria-valuenow", " aria-valuenow=\"", 18760, "\"", 18787, 1);
#nullable restore
#line 362 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
// aria-valuenow receives the unclamped percentage, so it can read 130 while the drawn width stays
// at 100.
WriteAttributeValue("", 18776, pctV, 18776, 11, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            // barVentasPct and lblVentasPct are the elements toggleVentasNetas updates; the script
            // checks for lblVentasPct first because both exist only when a positive goal was
            // rendered.
            WriteLiteral(" aria-valuemin=\"0\" aria-valuemax=\"100\" id=\"barVentasPct\"></div>\r\n                                </div>\r\n                            </div>\r\n");
#nullable restore
#line 365 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                        }

#line default
#line hidden
#nullable disable
            // lblVentasAnio holds the year total so the switch can replace it with the net year
            // figure without touching the rest of the line.
            WriteLiteral("                        \r\n                        <div class=\"kpi-sub mt-2 text-muted\" style=\"font-size: .75rem;\">Año: <span class=\"fw-bold\" id=\"lblVentasAnio\">");
#nullable restore
#line 367 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                                 // Gross year sales appear initially, matching the
                                                                                                                 // unchecked switch state.
                                                                                                                 Write(metricas.VentasAño.ToString("C2"));

#line default
#line hidden
#nullable disable
            // The collection card opens the payments detail on click. Unlike the sales card it has
            // no data attributes and no ids, so nothing on it changes after the page loads.
            WriteLiteral("</span></div>\r\n                    </div>\r\n                </div>\r\n            </div>\r\n            \r\n            <!-- Cobranza del Mes -->\r\n            <div class=\"kpi-card premium-card p-3\" onclick=\"verDetallePagos()\">\r\n                <div class=\"kpi-bar\" style=\"background:var(--p-success)\"></div>\r\n                <div class=\"d-flex align-items-start gap-3 pt-1 kpi-content\">\r\n                    <div class=\"kpi-icon\" style=\"background:#d1fae5\">\r\n                        <i class=\"fa fa-hand-holding-dollar\" style=\"color:var(--p-success)\"></i>\r\n                    </div>\r\n                    <div style=\"flex:1;\">\r\n                        <div class=\"kpi-value text-success\">");
#nullable restore
#line 379 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                       // Month collection total, formatted with the same
                                                       // culture-dependent C2 as the other cards.
                                                       Write(metricas.CobranzaMes.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</div>\r\n                        <div class=\"kpi-label\">Cobranza del Mes</div>\r\n                        \r\n");
#nullable restore
#line 381 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                         // Same goal block as for sales, guarded by a positive collection goal so
                         // the division never sees zero and the block disappears entirely when no
                         // goal exists.
                         if (metricas.MetaCobranzaMes > 0)
                        {
                            // Example: 45,000 collected against a 60,000 goal gives 75, which
                            // lands in the primary band by the same thresholds used for sales.
                            decimal pctC = (metricas.CobranzaMes / metricas.MetaCobranzaMes) * 100;
                            string colorC = pctC >= 100 ? "bg-success" : (pctC >= 75 ? "bg-primary" : (pctC >= 40 ? "bg-warning" : "bg-danger"));
                            string textColorC = pctC >= 100 ? "text-success" : (pctC >= 75 ? "text-primary" : (pctC >= 40 ? "text-warning" : "text-danger"));

#line default
#line hidden
#nullable disable
            // The collection goal markup carries no ids, unlike the sales version, because no
            // script ever recalculates it.
            WriteLiteral(@"                            <div class=""mt-2 w-100"">
                                <div class=""d-flex justify-content-between align-items-center mb-1"">
                                    <span class=""small fw-bold text-muted"" style=""font-size: 0.65rem;"">");
#nullable restore
#line 389 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                  // Same manual-versus-derived goal caption as on the
                                                                                                  // sales card, driven by MetaCobranzaManual.
                                                                                                  Write(metricas.MetaCobranzaManual ? "Meta Fija" : "Meta (Histórico +15%)");

#line default
#line hidden
#nullable disable
            WriteLiteral(": ");
#nullable restore
#line 389 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                                                                                       Write(metricas.MetaCobranzaMes.ToString("C2"));

#line default
#line hidden
#nullable disable
            // As for sales, the label's class is built from two literals plus the computed text
            // colour.
            WriteLiteral("</span>\r\n                                    <span");
            BeginWriteAttribute("class", " class=\"", 21016, "\"", 21048, 3);
            WriteAttributeValue("", 21024, "small", 21024, 5, true);
            WriteAttributeValue(" ", 21029, "fw-bolder", 21030, 10, true);
#nullable restore
#line 390 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
WriteAttributeValue(" ", 21039, textColorC, 21040, 8, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(" style=\"font-size: 0.65rem;\">");
#nullable restore
#line 390 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                                       // Whole-number display of the collection percentage;
                                                                                                                       // the colour was chosen from the unrounded value.
                                                                                                                       Write(pctC.ToString("F0"));

#line default
#line hidden
#nullable disable
            WriteLiteral("%</span>\r\n                                </div>\r\n                                <div class=\"progress\" style=\"height: 5px;\">\r\n                                    <div");
            BeginWriteAttribute("class", " class=\"", 21271, "\"", 21301, 2);
            WriteAttributeValue("", 21279, "progress-bar", 21279, 12, true);
#nullable restore
#line 391 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
WriteAttributeValue(" ", 21291, colorC, 21292, 9, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(" role=\"progressbar\"");
            BeginWriteAttribute("style", " style=\"", 21321, "\"", 21376, 3);
            WriteAttributeValue("", 21329, "width:", 21329, 6, true);
            // The width is clamped at 100 exactly as for sales.
            WriteAttributeValue(" ", 21335, 
#nullable restore
#line 391 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
    pctC > 100 ? 100 : pctC

#line default
#line hidden
#nullable disable
            , 21336, 38, false);
            WriteAttributeValue("", 21374, "%;", 21374, 2, true);
            EndWriteAttribute();
            BeginWriteAttribute("aria-valuenow", " aria-valuenow=\"", 21377, "\"", 21404, 1);
#nullable restore
#line 391 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
// aria-valuenow again carries the unclamped collection percentage.
WriteAttributeValue("", 21393, pctC, 21393, 11, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(" aria-valuemin=\"0\" aria-valuemax=\"100\"></div>\r\n                                </div>\r\n                            </div>\r\n");
#nullable restore
#line 394 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                        }

#line default
#line hidden
#nullable disable
            // The year line under collections shows the accumulated collection total for the
            // selected year.
            WriteLiteral("\r\n                        <div class=\"kpi-sub mt-2 text-muted\" style=\"font-size: .75rem;\">Año: <span class=\"fw-bold\">");
#nullable restore
#line 396 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                     Write(metricas.CobranzaAño.ToString("C2"));

#line default
#line hidden
#nullable disable
            // Overdue invoices not yet tied to a contra recibo. Clicking calls
            // verDetalleVencidoFacturas, whose request carries no month or year, so the list it
            // shows is not filtered by the selected period on the client side.
            WriteLiteral("</span></div>\r\n                    </div>\r\n                </div>\r\n            </div>\r\n\r\n            <!-- Facturas Pendientes (Sin CR) -->\r\n            <div class=\"kpi-card premium-card p-3\" onclick=\"verDetalleVencidoFacturas()\">\r\n                <div class=\"kpi-bar\" style=\"background:var(--p-danger)\"></div>\r\n                <div class=\"d-flex align-items-start gap-3 pt-1 kpi-content\">\r\n                    <div class=\"kpi-icon\" style=\"background:#fee2e2\">\r\n                        <i class=\"fa fa-file-contract fw-bold\" style=\"color:var(--p-danger)\"></i>\r\n                    </div>\r\n                    <div>\r\n                        <div class=\"kpi-value text-danger\">");
#nullable restore
#line 407 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                       Write(metricas.SaldoVencidoFacturas.ToString("C2"));

#line default
#line hidden
#nullable disable
            // The compound card spans two grid columns, or one below 1200 px through the media
            // rule in Styles. Its main area opens the combined contra recibo detail and the two
            // footer rows open the current and overdue lists, each with its own click handler.
            WriteLiteral("</div>\r\n                        <div class=\"kpi-label\">Facturas Pendientes</div>\r\n                        <div class=\"kpi-sub mt-1 text-muted\" style=\"font-size: .75rem;\">Vencidas sin C.R.</div>\r\n                    </div>\r\n                </div>\r\n            </div>\r\n\r\n            <!-- Compound Contra Recibos -->\r\n            <div class=\"kpi-card kpi-compound d-flex\" style=\"grid-column: span 2; padding: 0;\">\r\n                <div class=\"kpi-bar\" style=\"background:var(--p-warning)\"></div>\r\n                <div class=\"kpi-compound-main\" onclick=\"verDetalleTotalCR()\" style=\"flex:1;\">\r\n                    <div class=\"kpi-label\">Cartera General Contra Recibos</div>\r\n                    <div class=\"kpi-value\">");
#nullable restore
#line 420 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                      // The caption reads 'current plus overdue', but the amount is SaldoTotalCR
                      // exactly as sent; it is not added up from the two footer figures on this
                      // page.
                      Write(metricas.SaldoTotalCR.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</div>\r\n                    <div class=\"kpi-sub opacity-75 small\">Total Vigente + Vencido</div>\r\n                </div>\r\n                <div class=\"kpi-compound-footer\">\r\n                    <div class=\"kpi-compound-sub\" onclick=\"verDetalleVigenteCR()\">\r\n                        <div class=\"kpi-sub-icon-box bg-success bg-opacity-10 text-success\"><i class=\"fa fa-calendar-check\"></i></div>\r\n                        <div>\r\n                            <div class=\"kpi-label\" style=\"font-size: .6rem;\">VIGENTES</div>\r\n                            <div class=\"fw-bolder text-success\">");
#nullable restore
#line 427 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                          // Current, not-yet-due contra recibo balance; its
                                                          // row opens verDetalleVigenteCR.
                                                          Write(metricas.SaldoVigenteCR.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</div>\r\n                        </div>\r\n                    </div>\r\n                    <div class=\"kpi-compound-sub\" onclick=\"verDetalleVencidoCR()\">\r\n                        <div class=\"kpi-sub-icon-box bg-danger bg-opacity-10 text-danger\"><i class=\"fa fa-calendar-times\"></i></div>\r\n                        <div>\r\n                            <div class=\"kpi-label\" style=\"font-size: .6rem;\">VENCIDOS</div>\r\n                            <div class=\"fw-bolder text-danger\">");
#nullable restore
#line 434 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                          // Overdue contra recibo balance; its row opens
                                                          // verDetalleVencidoCR.
                                                          Write(metricas.SaldoVencidoCR.ToString("C2"));

#line default
#line hidden
#nullable disable
            // Second KPI row for cancellations, credit notes, expenses, purchases, supplier
            // payments and received XML. Each card shows the month figure with the year total
            // below and opens its own detail function, all of which reuse the same modal.
            WriteLiteral("</div>\r\n                        </div>\r\n                    </div>\r\n                </div>\r\n            </div>\r\n        </div>\r\n\r\n        <!-- Segunda Fila de KPIs: Gastos y Egresos -->\r\n        <div class=\"kpi-row mt-3\">\r\n            <!-- Facturas Canceladas -->\r\n            <div class=\"kpi-card premium-card p-3 flex-fill\" onclick=\"verDetalleCanceladas()\" style=\"cursor: pointer;\">\r\n                <div class=\"kpi-bar\" style=\"background:var(--p-danger)\"></div>\r\n                <div class=\"d-flex align-items-start gap-3 pt-1 kpi-content\">\r\n                    <div class=\"kpi-icon\" style=\"background:#fee2e2\">\r\n                        <i class=\"fa fa-ban\" style=\"color:var(--p-danger)\"></i>\r\n                    </div>\r\n                    <div>\r\n                        <div class=\"kpi-value text-danger\">");
#nullable restore
#line 450 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                       // Cancelled sales for the month; the card opens
                                                       // verDetalleCanceladas, which lists these invoices
                                                       // grouped by client for the same month and year.
                                                       Write(metricas.CanceladasMes.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</div>\r\n                        <div class=\"kpi-label\">Ventas Canceladas</div>\r\n                        <div class=\"kpi-sub mt-1 text-muted\" style=\"font-size: .75rem;\">Año: <span class=\"fw-bold\">");
#nullable restore
#line 452 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                           Write(metricas.CanceladasAño.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</span></div>\r\n                    </div>\r\n                </div>\r\n            </div>\r\n\r\n            <!-- Notas de Crédito -->\r\n            <div class=\"kpi-card premium-card p-3 flex-fill\" onclick=\"verDetalleNotasCredito()\" style=\"cursor: pointer;\">\r\n                <div class=\"kpi-bar\" style=\"background:var(--p-info)\"></div>\r\n                <div class=\"d-flex align-items-start gap-3 pt-1 kpi-content\">\r\n                    <div class=\"kpi-icon\" style=\"background:#e0f2fe\">\r\n                        <i class=\"fa fa-undo\" style=\"color:var(--p-info)\"></i>\r\n                    </div>\r\n                    <div>\r\n                        <div class=\"kpi-value text-info\">");
#nullable restore
#line 464 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                    // Credit notes for the month; the card opens
                                                    // verDetalleNotasCredito for the same period.
                                                    Write(metricas.NotasCreditoMes.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</div>\r\n                        <div class=\"kpi-label\">Ventas Nota de Credito</div>\r\n                        <div class=\"kpi-sub mt-1 text-muted\" style=\"font-size: .75rem;\">Año: <span class=\"fw-bold\">");
#nullable restore
#line 466 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                        Write(metricas.NotasCreditoAño.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</span></div>\r\n                    </div>\r\n                </div>\r\n            </div>\r\n\r\n            <!-- Gastos -->\r\n            <div class=\"kpi-card premium-card p-3 flex-fill\" onclick=\"verDetalleGastos()\" style=\"cursor: pointer;\">\r\n                <div class=\"kpi-bar\" style=\"background:var(--p-warning)\"></div>\r\n                <div class=\"d-flex align-items-start gap-3 pt-1 kpi-content\">\r\n                    <div class=\"kpi-icon\" style=\"background:#fef3c7\">\r\n                        <i class=\"fa fa-shopping-basket\" style=\"color:var(--p-warning)\"></i>\r\n                    </div>\r\n                    <div>\r\n                        <div class=\"kpi-value text-warning\">");
#nullable restore
#line 478 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                       // Expenses for the month; its detail groups the rows
                                                       // by supplier.
                                                       Write(metricas.GastosMes.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</div>\r\n                        <div class=\"kpi-label\">Gastos</div>\r\n                        <div class=\"kpi-sub mt-1 text-muted\" style=\"font-size: .75rem;\">Año: <span class=\"fw-bold\">");
#nullable restore
#line 480 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                           Write(metricas.GastosAño.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</span></div>\r\n                    </div>\r\n                </div>\r\n            </div>\r\n\r\n            <!-- Facturas de Compra -->\r\n            <div class=\"kpi-card premium-card p-3 flex-fill\" onclick=\"verDetalleCompras()\" style=\"cursor: pointer;\">\r\n                <div class=\"kpi-bar\" style=\"background:var(--p-info)\"></div>\r\n                <div class=\"d-flex align-items-start gap-3 pt-1 kpi-content\">\r\n                    <div class=\"kpi-icon\" style=\"background:#e0f2fe\">\r\n                        <i class=\"fa fa-boxes\" style=\"color:var(--p-info)\"></i>\r\n                    </div>\r\n                    <div>\r\n                        <div class=\"kpi-value text-info\">");
#nullable restore
#line 492 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                    // Purchase invoices for the month; its detail is
                                                    // verDetalleCompras.
                                                    Write(metricas.ComprasMes.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</div>\r\n                        <div class=\"kpi-label\">Facturas de Compra</div>\r\n                        <div class=\"kpi-sub mt-1 text-muted\" style=\"font-size: .75rem;\">Año: <span class=\"fw-bold\">");
#nullable restore
#line 494 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                        Write(metricas.ComprasAño.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</span></div>\r\n                    </div>\r\n                </div>\r\n            </div>\r\n\r\n            <!-- Pagos a Proveedores -->\r\n            <div class=\"kpi-card premium-card p-3 flex-fill\" onclick=\"verDetallePagosProveedores()\" style=\"cursor: pointer;\">\r\n                <div class=\"kpi-bar\" style=\"background:var(--p-success)\"></div>\r\n                <div class=\"d-flex align-items-start gap-3 pt-1 kpi-content\">\r\n                    <div class=\"kpi-icon\" style=\"background:#d1fae5\">\r\n                        <i class=\"fa fa-hand-holding-dollar\" style=\"color:var(--p-success)\"></i>\r\n                    </div>\r\n                    <div>\r\n                        <div class=\"kpi-value text-success\">");
#nullable restore
#line 506 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                       // Payments made to suppliers this month; its detail
                                                       // is verDetallePagosProveedores.
                                                       Write(metricas.PagosMes.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</div>\r\n                        <div class=\"kpi-label\">Pagos a Proveedores</div>\r\n                        <div class=\"kpi-sub mt-1 text-muted\" style=\"font-size: .75rem;\">Año: <span class=\"fw-bold\">");
#nullable restore
#line 508 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                           Write(metricas.PagosAño.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</span></div>\r\n                    </div>\r\n                </div>\r\n            </div>\r\n\r\n            <!-- XML Recibidos (Compound) -->\r\n            <div class=\"kpi-card kpi-compound d-flex flex-fill\" style=\"padding: 0;\">\r\n                <div class=\"kpi-bar\" style=\"background:#6366f1\"></div>\r\n                <div class=\"kpi-compound-main\" style=\"flex:1;\">\r\n                    <div class=\"kpi-label\">XML Recibidos SAT</div>\r\n                    <div class=\"kpi-value\" style=\"color:#6366f1\">");
#nullable restore
#line 520 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                      // The XML card's headline is summed here from income
                                                      // and payment CFDI totals: 120,000 plus 30,000 shows
                                                      // 150,000. Its two footer rows open separate income
                                                      // and payment lists.
                                                      Write((metricas.XmlIngresosMes + metricas.XmlPagosMes).ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</div>\r\n                    <div class=\"kpi-sub opacity-75 small\">Total CFDI Ingresos + Pagos</div>\r\n                </div>\r\n                <div class=\"kpi-compound-footer\">\r\n                    <div class=\"kpi-compound-sub\" onclick=\"verDetalleXmlIngresos()\" style=\"cursor: pointer;\">\r\n                        <div class=\"kpi-sub-icon-box bg-primary bg-opacity-10 text-primary\"><i class=\"fa fa-file-invoice\"></i></div>\r\n                        <div>\r\n                            <div class=\"kpi-label\" style=\"font-size: .6rem;\">INGRESOS</div>\r\n                            <div class=\"fw-bolder\" style=\"color:#6366f1\">");
#nullable restore
#line 527 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                    // Income XML total, linked to verDetalleXmlIngresos.
                                                    Write(metricas.XmlIngresosMes.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</div>\r\n                        </div>\r\n                    </div>\r\n                    <div class=\"kpi-compound-sub\" onclick=\"verDetalleXmlPagos()\" style=\"cursor: pointer;\">\r\n                        <div class=\"kpi-sub-icon-box bg-secondary bg-opacity-10 text-secondary\"><i class=\"fa fa-receipt\"></i></div>\r\n                        <div>\r\n                            <div class=\"kpi-label\" style=\"font-size: .6rem;\">PAGOS</div>\r\n                            <div class=\"fw-bolder text-secondary\">");
#nullable restore
#line 534 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                            // Payment XML total, linked to verDetalleXmlPagos.
                                                            Write(metricas.XmlPagosMes.ToString("C2"));

#line default
#line hidden
#nullable disable
            // The main chart canvas and, further on, the two gauge canvases are written empty; the
            // DOMContentLoaded handler in Scripts finds them by id and draws into them once the
            // document is parsed.
            WriteLiteral("</div>\r\n                        </div>\r\n                    </div>\r\n                </div>\r\n            </div>\r\n        </div>\r\n    </div>\r\n\r\n    <!-- TILE: Gráfica Premium de Ventas -->\r\n    <div class=\"dashboard-tile tile-w-100 mb-4\" id=\"tile-grafica\">\r\n        <div class=\"row g-3\">\r\n            <!-- Gráfica Principal (75%) -->\r\n            <div class=\"col-lg-8\">\r\n                <div class=\"chart-card shadow-sm border-0\" style=\"height: 100%;\">\r\n                    <div class=\"chart-header\">\r\n                        <div><i class=\"fa fa-chart-area text-primary me-2\"></i>Evolución de Ventas vs Cobranza</div>\r\n                        <div class=\"d-flex gap-3 small fw-bold opacity-75\">\r\n                            <span class=\"text-primary\"><i class=\"fa fa-circle me-1\" style=\"font-size:0.4rem;\"></i>Ventas</span>\r\n                            <span style=\"color:#10b981\"><i class=\"fa fa-circle me-1\" style=\"font-size:0.4rem;\"></i>Cobranza</span>\r\n                            <span class=\"text-danger\"><i class=\"fa fa");
            WriteLiteral(@"-circle me-1"" style=""font-size:0.4rem;""></i>Brecha</span>
                        </div>
                    </div>
                    <div class=""canvas-wrapper"" style=""height:280px;"">
                        <canvas id=""mainChart""></canvas>
                    </div>
                </div>
            </div>
            <!-- Gauges de Metas (25%) -->
            <div class=""col-lg-4"">
                <div class=""chart-card shadow-sm border-0 mb-3 text-center"" style=""padding: 1rem 1rem 0.5rem;"">
                    <div class=""fw-bold small text-muted mb-1""><i class=""fa fa-bullseye text-primary me-1""></i>META VENTAS</div>
                    <div style=""position:relative; width:100%; max-width:180px; margin:0 auto;"">
                        <canvas id=""gaugeVentas"" style=""max-height:120px;""></canvas>
                        <div style=""position:absolute; bottom:8px; left:50%; transform:translateX(-50%); text-align:center;"">
                            <div class=""fw-bolder text-dark""");
            // The gauge label starts at "0%" and crearGauge overwrites it. When the goal is zero
            // or negative the function returns early, so "0%" and an empty subtitle remain
            // visible.
            WriteLiteral(@" style=""font-size:1.1rem;"" id=""gaugeVentasLabel"">0%</div>
                        </div>
                    </div>
                    <div class=""small text-muted mt-1"" id=""gaugeVentasSub"" style=""font-size:0.68rem;""></div>
                </div>
                <div class=""chart-card shadow-sm border-0 text-center"" style=""padding: 1rem 1rem 0.5rem;"">
                    <div class=""fw-bold small text-muted mb-1""><i class=""fa fa-bullseye me-1"" style=""color:#10b981;""></i>META COBRANZA</div>
                    <div style=""position:relative; width:100%; max-width:180px; margin:0 auto;"">
                        <canvas id=""gaugeCobranza"" style=""max-height:120px;""></canvas>
                        <div style=""position:absolute; bottom:8px; left:50%; transform:translateX(-50%); text-align:center;"">
                            <div class=""fw-bolder text-dark"" style=""font-size:1.1rem;"" id=""gaugeCobranzaLabel"">0%</div>
                        </div>
                    </div>
                    <div class=""small");
            // gaugeCobranzaSub receives the "$collected / $goal" text from crearGauge, in es-MX
            // number formatting.
            WriteLiteral(" text-muted mt-1\" id=\"gaugeCobranzaSub\" style=\"font-size:0.68rem;\"></div>\r\n                </div>\r\n            </div>\r\n        </div>\r\n    </div>\r\n\r\n\r\n\r\n    <!-- TILE: Desglose Mensual -->\r\n    <div class=\"dashboard-tile tile-w-100\" id=\"tile-monthly\">\r\n        <!-- Acumulado del Año (Desglose Mensual Horizontal) -->\r\n        <div class=\"card border-0 shadow-sm mb-4\" style=\"border-radius: 16px;\">\r\n    <div class=\"card-header bg-white border-0 pt-4 px-4 d-flex justify-content-between align-items-center\">\r\n        <h5 class=\"fw-800 mb-0\"><i class=\"fa fa-calendar-alt text-muted me-2\"></i>Desempeño Mensual (");
#nullable restore
#line 595 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                                                      // The monthly table heading shows the selected year,
                                                                                                                                      // which can differ from the current calendar year
                                                                                                                                      // after navigation.
                                                                                                                                      Write(anioActual);

#line default
#line hidden
#nullable disable
            WriteLiteral(")</h5>\r\n        <div class=\"d-flex gap-4 small fw-800\">\r\n            <span class=\"text-primary\"><i class=\"fa fa-circle me-1\" style=\"font-size: 0.5rem;\"></i>VENTAS ");
#nullable restore
#line 597 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                             // The header totals repeat the year figures already
                                                                                                             // shown on the KPI cards.
                                                                                                             Write(metricas.VentasAño.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</span>\r\n            <span class=\"text-success\"><i class=\"fa fa-circle me-1\" style=\"font-size: 0.5rem;\"></i>COBRANZA ");
#nullable restore
#line 598 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                                 Write(metricas.CobranzaAño.ToString("C2"));

#line default
#line hidden
#nullable disable
            // Header cell for the metric names; month columns are appended by the loop that
            // follows.
            WriteLiteral(@"</span>
        </div>
    </div>
    <div class=""card-body px-4 pb-4"">
        <div class=""table-responsive"">
            <table class=""table table-bordered align-middle mb-0 text-center"" style=""border-color: #f1f5f9;"">
                <thead class=""bg-light"">
                    <tr>
                        <th class=""text-start bg-white border-0 py-3"" style=""min-width: 140px; font-size: 0.65rem; letter-spacing: 1px; color: #64748b; text-transform: uppercase;"">MÉTRICA / MES</th>
");
#nullable restore
#line 606 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                         // AcumuladoMensual drives every column: the header and each of the five
                         // body rows loop over the same list independently, so columns line up
                         // only because every loop walks the list in the same order.
                         foreach (var ma in metricas.AcumuladoMensual)
                        {

#line default
#line hidden
#nullable disable
            WriteLiteral("                            <th");
            BeginWriteAttribute("class", " class=\"", 35555, "\"", 35626, 2);
#nullable restore
#line 607 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
// The column of the selected month is highlighted; mesActual comes from the selected period, so
// for a past year the matching month of that year is marked.
WriteAttributeValue("", 35563, ma.Mes == mesActual ? "bg-primary text-white" : "text-dark", 35563, 58, false);

#line default
#line hidden
#nullable disable
            WriteAttributeValue(" ", 35621, "py-3", 35622, 5, true);
            EndWriteAttribute();
            WriteLiteral(" style=\"min-width: 105px; font-size: 0.75rem; font-weight: 800; border-color: #e2e8f0;\">\r\n                                ");
#nullable restore
#line 608 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                           // Month names are upper-cased with the server's current culture.
                           Write(ma.NombreMes.ToUpper());

#line default
#line hidden
#nullable disable
            WriteLiteral("\r\n                            </th>\r\n");
#nullable restore
#line 610 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                        }

#line default
#line hidden
#nullable disable
            // The first body row shows the locked cut-off values captured at the day-five close
            // named in its caption.
            WriteLiteral(@"                    </tr>
                </thead>
                <tbody>
                    <tr>
                        <td class=""text-start fw-800 text-dark small uppercase px-3"" style=""font-size: 0.65rem; letter-spacing: 0.5px;""><i class=""fa fa-lock text-muted me-1""></i>VENTAS (CORTE DÍA 5)</td>
");
#nullable restore
#line 614 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                         foreach (var ma in metricas.AcumuladoMensual)
                        {

#line default
#line hidden
#nullable disable
            WriteLiteral("                            <td class=\"fw-800 text-dark\" style=\"font-size: 0.85rem; background-color: #f8fafc;\">");
#nullable restore
#line 615 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                        // Cut-off sales are printed as sent in VentasCorte;
                                                                                                        // this page does not compute them.
                                                                                                        Write(ma.VentasCorte.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</td>\r\n");
#nullable restore
#line 616 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                        }

#line default
#line hidden
#nullable disable
            // The next row shows current sales for each month, with a note where they dropped
            // below the locked cut-off figure.
            WriteLiteral(@"                    </tr>
                    <tr>
                        <td class=""text-start fw-800 text-muted small uppercase px-3 border-top-0"" style=""font-size: 0.6rem; letter-spacing: 0.5px;"">VENTAS (ACTUALES)</td>
");
#nullable restore
#line 619 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                         foreach (var ma in metricas.AcumuladoMensual)
                        {
                            // A positive difference means current sales have fallen below the
                            // cut-off snapshot. A snapshot of 10,000 with current sales of 9,200
                            // gives 800, printed as a red note with a leading minus; equal or
                            // higher current sales produce no note at all.
                            var diffV = ma.VentasCorte - ma.Ventas;
                            // The note is built as an HTML string so it can hold a line break and
                            // a styled span; only a currency-formatted decimal is concatenated
                            // into it.
                            var txtDiffV = diffV > 0 ? "<br><span class='text-danger' style='font-size: 0.6rem;'>-" + diffV.ToString("C2") + "</span>" : "";

#line default
#line hidden
#nullable disable
            WriteLiteral("                            <td class=\"fw-800 text-primary border-top-0\" style=\"font-size: 0.8rem;\">");
#nullable restore
#line 622 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                          Write(ma.Ventas.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral(" ");
#nullable restore
#line 622 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                                            // Html.Raw writes the note as markup rather than
                                                                                                                            // encoded text; an empty note adds nothing to the
                                                                                                                            // cell.
                                                                                                                            Write(Html.Raw(txtDiffV));

#line default
#line hidden
#nullable disable
            WriteLiteral("</td>\r\n");
#nullable restore
#line 623 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                        }

#line default
#line hidden
#nullable disable
            // Same pair of rows for collections: the locked cut-off row first, then the current
            // row with its difference note.
            WriteLiteral(@"                    </tr>
                    <tr>
                        <td class=""text-start fw-800 text-dark small uppercase px-3"" style=""font-size: 0.65rem; letter-spacing: 0.5px;""><i class=""fa fa-lock text-muted me-1""></i>COBRANZA (CORTE DÍA 5)</td>
");
#nullable restore
#line 626 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                         foreach (var ma in metricas.AcumuladoMensual)
                        {

#line default
#line hidden
#nullable disable
            WriteLiteral("                            <td class=\"fw-800 text-dark\" style=\"font-size: 0.85rem; background-color: #f8fafc;\">");
#nullable restore
#line 627 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                        // Cut-off collections are printed exactly as
                                                                                                        // delivered in CobranzaCorte.
                                                                                                        Write(ma.CobranzaCorte.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</td>\r\n");
#nullable restore
#line 628 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                        }

#line default
#line hidden
#nullable disable
            WriteLiteral(@"                    </tr>
                    <tr>
                        <td class=""text-start fw-800 text-muted small uppercase px-3 border-top-0"" style=""font-size: 0.6rem; letter-spacing: 0.5px;"">COBRANZA (ACTUAL)</td>
");
#nullable restore
#line 631 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                         foreach (var ma in metricas.AcumuladoMensual)
                        {
                            var diffC = ma.CobranzaCorte - ma.Cobranza;
                            // Same comparison for collections: a snapshot of 5,000 against a
                            // current 4,500 gives 500, shown as a red minus note; no drop means no
                            // note.
                            var txtDiffC = diffC > 0 ? "<br><span class='text-danger' style='font-size: 0.6rem;'>-" + diffC.ToString("C2") + "</span>" : "";

#line default
#line hidden
#nullable disable
            WriteLiteral("                            <td class=\"fw-800 text-success border-top-0\" style=\"font-size: 0.8rem;\">");
#nullable restore
#line 634 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                           Write(ma.Cobranza.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral(" ");
#nullable restore
#line 634 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                                             // Raw output again, so the line break and span in
                                                                                                                             // the collection note render as markup.
                                                                                                                             Write(Html.Raw(txtDiffC));

#line default
#line hidden
#nullable disable
            WriteLiteral("</td>\r\n");
#nullable restore
#line 635 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                        }

#line default
#line hidden
#nullable disable
            // The last row compares the two current figures per month.
            WriteLiteral(@"                    </tr>
                    <tr class=""bg-light bg-opacity-50"">
                        <td class=""text-start fw-800 text-muted small uppercase px-3"" style=""font-size: 0.6rem; letter-spacing: 0.5px;"">DIFERENCIA (ACTUAL)</td>
");
#nullable restore
#line 638 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                         foreach (var ma in metricas.AcumuladoMensual)
                        {
                            // Current sales minus current collections for the month: 5,000 sold
                            // and 7,000 collected gives -2,000, which receives text-danger; zero
                            // or a positive gap stays dark.
                            var diff = ma.Ventas - ma.Cobranza;

#line default
#line hidden
#nullable disable
            WriteLiteral("                            <td");
            BeginWriteAttribute("class", " class=\"", 38697, "\"", 38754, 2);
            WriteAttributeValue("", 38705, "fw-800", 38705, 6, true);
#nullable restore
#line 640 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
WriteAttributeValue(" ", 38711, diff >= 0 ? "text-dark" : "text-danger", 38712, 42, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(" style=\"font-size: 0.8rem;\">\r\n                                ");
#nullable restore
#line 641 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                           // Negative differences print with the culture's negative currency
                           // pattern produced by C2.
                           Write(diff.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("\r\n                            </td>\r\n");
#nullable restore
#line 643 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                        }

#line default
#line hidden
#nullable disable
            // Closes the monthly tile and opens the analysis tile with the ranking and insights
            // columns side by side; below 1200 px the lower-grid rule stacks them.
            WriteLiteral(@"                    </tr>
                </tbody>
            </table>
        </div>
    </div>
</div>
    </div> <!-- TILE: Desglose Mensual -->





    <!-- TILE: Sección de Análisis y Ranking -->
    <div class=""dashboard-tile tile-w-100"" id=""tile-analysis"">
        <div class=""lower-grid"">
    <!-- Columna 1: Ranking Unificado -->
    <div class=""lower-card premium-card border-0 shadow-sm p-4"">
        <div class=""d-flex justify-content-between align-items-center mb-4"">
            <h5 class=""fw-bolder mb-0""><i class=""fa fa-trophy text-warning me-2""></i>Top Clientes del Periodo</h5>
            <div class=""d-flex gap-3 extra-small fw-bold text-uppercase opacity-75"">
                <span class=""text-indigo""><i class=""fa fa-circle me-1""></i>Facturación</span>
                <span class=""text-emerald""><i class=""fa fa-circle me-1""></i>Recibido</span>
            </div>
        </div>
        <div class=""rank-container"" style=""max-height: 500px;"">

");
#nullable restore
#line 662 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
             // An empty ranking shows a placeholder row; the foreach that follows then runs zero
             // times, so no explicit else branch is needed.
             if (!metricas.TopClientesUnified.Any())
            {

#line default
#line hidden
#nullable disable
            WriteLiteral("                <div class=\"text-center py-5 text-muted\">No hay actividad en este período.</div>\r\n");
#nullable restore
#line 664 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
            }
            // Each client in TopClientesUnified becomes one clickable ranking row, in the order
            // the list already has; this page does not sort it.
            foreach (var c in metricas.TopClientesUnified)
            {

#line default
#line hidden
#nullable disable
            WriteLiteral("                <div class=\"rank-item border-bottom mb-0 py-3\"");
            // The onclick call is assembled as verDetalleCliente(id, 'name', 'factura'). The
            // pieces are written as attribute values, so the finished JavaScript text also goes
            // through HTML attribute encoding.
            BeginWriteAttribute("onclick", " onclick=\"", 40188, "\"", 40260, 7);
            WriteAttributeValue("", 40198, "verDetalleCliente(", 40198, 18, true);
#nullable restore
#line 666 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
WriteAttributeValue("", 40216, c.BusinessEntityID, 40216, 19, false);

#line default
#line hidden
#nullable disable
            WriteAttributeValue("", 40235, ",", 40235, 1, true);
            WriteAttributeValue(" ", 40236, "\'", 40237, 2, true);
#nullable restore
#line 666 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
// JavaScriptStringEncode escapes the client name so it can sit inside the single-quoted JavaScript
// argument built around it without ending the string early.
WriteAttributeValue("", 40238, System.Web.HttpUtility.JavaScriptStringEncode(c.Nombre), 40238, 9, false);

#line default
#line hidden
#nullable disable
            WriteAttributeValue("", 40247, "\',", 40247, 2, true);
            // The fixed 'factura' type makes verDetalleCliente use the detalle-cliente endpoint
            // and skip the per-plant chart, which it loads only when the type is 'cr'.
            WriteAttributeValue(" ", 40249, "\'factura\')", 40250, 11, true);
            EndWriteAttribute();
            WriteLiteral(">\r\n                    <div class=\"d-flex justify-content-between align-items-center mb-2\">\r\n                        <span class=\"fw-800 text-dark small text-uppercase\">");
#nullable restore
#line 668 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                       // Write encodes the client name for the visible
                                                                       // label text.
                                                                       Write(c.Nombre);

#line default
#line hidden
#nullable disable
            WriteLiteral("</span>\r\n                        <div class=\"d-flex gap-4\">\r\n                            <div class=\"text-end\" style=\"min-width: 100px;\">\r\n                                <div class=\"text-muted\" style=\"font-size: 0.6rem; font-weight: 800;\">VENTAS</div>\r\n                                <div class=\"text-primary fw-800\">");
#nullable restore
#line 672 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                            // Invoiced amount for the client in this period.
                                                            Write(c.MontoFactura.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</div>\r\n                            </div>\r\n                            <div class=\"text-end\" style=\"min-width: 100px;\">\r\n                                <div class=\"text-muted\" style=\"font-size: 0.6rem; font-weight: 800;\">C.R.</div>\r\n                                <div class=\"text-success fw-800\">");
#nullable restore
#line 675 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                            // Contra recibo amount for the same client.
                                                            Write(c.MontoCR.ToString("C2"));

#line default
#line hidden
#nullable disable
            WriteLiteral(@"</div>
                            </div>
                        </div>
                    </div>
                    
                    <div class=""row g-2 align-items-center"">
                        <div class=""col"">
                            <div class=""progress-bar-container"" style=""height: 5px;"">
                                <div class=""progress-bar-fill bg-sales""");
            BeginWriteAttribute("style", " style=\"", 41502, "\"", 41553, 3);
            WriteAttributeValue("", 41510, "width:", 41510, 6, true);
#nullable restore
#line 681 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
// Bar widths come as percentages from PorcentajeFactura with one decimal, e.g. 42.36 gives "width:
// 42.4%". Values above 100 are not clamped here; the container's overflow: hidden keeps the fill
// inside the track.
WriteAttributeValue(" ", 41516, c.PorcentajeFactura.ToString("F1"), 41517, 35, false);

#line default
#line hidden
#nullable disable
            WriteAttributeValue("", 41552, "%", 41552, 1, true);
            EndWriteAttribute();
            WriteLiteral(@"></div>
                            </div>
                        </div>
                        <div class=""col"">
                            <div class=""progress-bar-container"" style=""height: 5px;"">
                                <div class=""progress-bar-fill bg-cr""");
            BeginWriteAttribute("style", " style=\"", 41829, "\"", 41875, 3);
            WriteAttributeValue("", 41837, "width:", 41837, 6, true);
#nullable restore
#line 684 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
// The second bar uses PorcentajeCR with the same one-decimal formatting and the green bg-cr fill
// class.
WriteAttributeValue(" ", 41843, c.PorcentajeCR.ToString("F1"), 41844, 30, false);

#line default
#line hidden
#nullable disable
            WriteAttributeValue("", 41874, "%", 41874, 1, true);
            EndWriteAttribute();
            WriteLiteral("></div>\r\n                            </div>\r\n                        </div>\r\n                    </div>\r\n                </div>\r\n");
#nullable restore
#line 688 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
            }

#line default
#line hidden
#nullable disable
            // Opens the insights column with the year-over-year tiles and the recommendations
            // panel.
            WriteLiteral(@"        </div>
    </div>

    <!-- Columna 2: Portfolio Analysis -->
    <div class=""lower-card premium-card border-0 shadow-sm p-4"">
        <div class=""d-flex align-items-center justify-content-between mb-4"">
            <h5 class=""fw-bolder mb-0""><i class=""fa fa-brain text-indigo me-2""></i>Executive Insights</h5>
            <span class=""badge bg-indigo-soft text-indigo rounded-pill px-3 py-2 small"">AI Powered Analysis</span>
        </div>
        <div>
             <!-- Comparativo YoY con nuevo estilo -->
             <div class=""row g-3 mb-4 text-center"">
                 <div class=""col-6"">
                     <div class=""p-3 bg-light rounded-4 border"">
                         <div class=""text-muted extra-small fw-bold text-uppercase mb-1"">Crecimiento Ventas</div>
                         <div");
            BeginWriteAttribute("class", " class=\"", 42850, "\"", 42961, 3);
            WriteAttributeValue("", 42858, "fs-4", 42858, 4, true);
            WriteAttributeValue(" ", 42862, "fw-bolder", 42863, 10, true);
#nullable restore
#line 709 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
// Green when this month's sales match or beat the same month one year earlier, red otherwise;
// equality counts as growth.
WriteAttributeValue(" ", 42872, metricas.VentasMes >= metricas.VentasMesAnteriorAnio ? "text-emerald" : "text-danger", 42873, 88, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(">\r\n                             ");
#nullable restore
#line 710 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                        // Only the plus sign is written explicitly; a negative result already
                        // carries its own minus from ToString.
                        Write((metricas.VentasMes - metricas.VentasMesAnteriorAnio) >= 0 ? "+" : "");

#line default
#line hidden
#nullable disable
#nullable restore
#line 710 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                   // Year-over-year change computed as (current −
                                                                                                   // previous) × 100 / previous, or 0 when there is no
                                                                                                   // prior-year figure to divide by. 120,000 against
                                                                                                   // 100,000 gives +20%, 80,000 gives -20%. With no
                                                                                                   // prior sales the sign test above still sees a
                                                                                                   // non-negative difference, so the tile reads +0%.
                                                                                                   Write((metricas.VentasMesAnteriorAnio > 0 ? ((metricas.VentasMes - metricas.VentasMesAnteriorAnio) * 100 / metricas.VentasMesAnteriorAnio) : 0).ToString("F0"));

#line default
#line hidden
#nullable disable
            // Second tile, labelled as collection efficiency, compares this month's collection
            // with the same month last year.
            WriteLiteral(@"%
                         </div>
                     </div>
                 </div>
                 <div class=""col-6"">
                     <div class=""p-3 bg-light rounded-4 border"">
                         <div class=""text-muted extra-small fw-bold text-uppercase mb-1"">Eficiencia Cobro</div>
                         <div");
            BeginWriteAttribute("class", " class=\"", 43557, "\"", 43672, 3);
            WriteAttributeValue("", 43565, "fs-4", 43565, 4, true);
            WriteAttributeValue(" ", 43569, "fw-bolder", 43570, 10, true);
#nullable restore
#line 714 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
// Green when collections equal or exceed the prior-year month, red otherwise.
WriteAttributeValue(" ", 43579, metricas.CobranzaMes >= metricas.CobranzaMesAnteriorAnio ? "text-emerald" : "text-danger", 43580, 92, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(">\r\n                             ");
#nullable restore
#line 715 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                        Write((metricas.CobranzaMes - metricas.CobranzaMesAnteriorAnio) >= 0 ? "+" : "");

#line default
#line hidden
#nullable disable
#nullable restore
#line 715 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                                                                                                    // Same formula for collections: 45,000 against
                                                                                                    // 50,000 gives -10%; a zero prior-year figure shows
                                                                                                    // 0.
                                                                                                    Write((metricas.CobranzaMesAnteriorAnio > 0 ? ((metricas.CobranzaMes - metricas.CobranzaMesAnteriorAnio) * 100 / metricas.CobranzaMesAnteriorAnio) : 0).ToString("F0"));

#line default
#line hidden
#nullable disable
            WriteLiteral(@"%
                         </div>
                     </div>
                 </div>
             </div>

             <div class=""insight-alert p-3 rounded-4 mb-4"" style=""background: linear-gradient(135deg, rgba(99, 102, 241, 0.05) 0%, rgba(16, 185, 129, 0.05) 100%); border: 1px solid rgba(99, 102, 241, 0.1);"">
                <div class=""fw-800 text-indigo small mb-3 text-uppercase"" style=""letter-spacing: 1px;""><i class=""fa fa-magic me-2""></i>Recomendaciones del Asistente</div>
                <div class=""small"">
                    ");
#nullable restore
#line 722 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
               // The recommendations are markup built by GetRecomendacionInteligente at the end of
               // this class, so Html.Raw is needed to render them as elements rather than visible
               // tags.
               Write(Html.Raw(GetRecomendacionInteligente(metricas)));

#line default
#line hidden
#nullable disable
            // The refresh button reuses irMesActual, so it jumps to the current month instead of
            // reloading the period being viewed.
            WriteLiteral(@"
                </div>
             </div>

             <div class=""text-center"">
                 <button class=""btn btn-indigo rounded-pill px-4 fw-bold shadow-sm"" onclick=""irMesActual()"">
                     <i class=""fa fa-sync-alt me-2""></i>Actualizar Métricas
                 </button>
             </div>
        </div>
    </div>
</div>
        </div> <!-- lower-grid -->
    </div> <!-- TILE: Sección de Análisis y Ranking -->
</div> <!-- main-dashboard-grid -->

<!-- Modal Detalle Cliente -->
<div class=""modal fade modal-resizable modal-draggable"" id=""modalDetalleCliente"" tabindex=""-1"" aria-hidden=""true"">
    <div class=""modal-dialog modal-lg modal-dialog-centered"">

        <div class=""modal-content border-0 shadow-lg position-relative"" style=""border-radius: 20px;"">

            <div class=""modal-header border-0 pb-0"">
                <h5 class=""modal-title fw-bold"" id=""modalClienteLabel"">Detalle de Facturación</h5>
                <button type=""button"" class=""btn-close"" dat");
            // One modal serves every detail function: each retitles it, rewrites the subtitle and
            // the second column header, and replaces the body of listaFacturasCliente. The
            // plant-chart column starts hidden with d-none and is shown only by the 'cr' path of
            // verDetalleCliente.
            WriteLiteral(@"a-bs-dismiss=""modal"" aria-label=""Close""></button>
            </div>
            <div class=""modal-body pt-3"">
                <p class=""text-muted small mb-4"" id=""modalClienteSub"">Listado de documentos del periodo seleccionado.</p>
                
                <div class=""row g-4"">
                    <!-- Sección Gráfica de Plantas (Solo para CR) -->
                    <div class=""col-lg-5 d-none"" id=""col-grafica-plantas"">
                        <div class=""p-3 bg-light rounded-4 h-100"">
                            <h6 class=""fw-bold small mb-3"">Ventas por Planta</h6>
                            <div style=""height: 300px;"">
                                <canvas id=""chartPlantasModal""></canvas>
                            </div>
                        </div>
                    </div>

                    <div class=""col-lg-12"" id=""col-tabla-docs"">
                        <div class=""table-responsive border rounded-3"">
                            <table class=""table table-hover ali");
            // The table has four columns; every renderer below writes rows whose cells or colspans
            // add up to four, so grouped rows stay aligned with these headers.
            WriteLiteral(@"gn-middle mb-0"">
                                <thead class=""sticky-thead"">

                                    <tr class=""small text-muted"">
                                        <th class=""border-0"">FOLIO</th>
                                        <th class=""border-0"" id=""th-cliente-modal"">FECHA</th>
                                        <th class=""border-0 text-end"">MONTO</th>
                                        <th class=""border-0"">ESTADO</th>
                                    </tr>
                                </thead>
                                <tbody id=""listaFacturasCliente"">
                                    <!-- JS fill -->
                                </tbody>
                            </table>
                        </div>
                    </div>
                </div>
            </div>
            <div class=""resizer-handle"">
                <i class=""fa fa-arrows-alt-h"" style=""transform: rotate(45deg); font-size: 10px;""></i>
            </di");
            // Closes the modal shell; the handle in its corner is decorative, since resizing comes
            // from the CSS resize property on .modal-content.
            WriteLiteral("v>\r\n        </div>\r\n    </div>\r\n</div>\r\n\r\n");
            // Registers the Scripts section with all browser logic. Chart.js and Bootstrap's modal
            // are used as globals (Chart and bootstrap.Modal), so they need to be loaded before
            // these handlers run.
            DefineSection("Scripts", async() => {
                // escapeHtml replaces & first, so the entities produced for <, >, and quotes are
                // not escaped a second time; the renderers apply it to text fields inserted into
                // innerHTML. cambiarPeriodo stores the yyyy-MM value in localStorage and
                // navigates. cambiarMes relies on Date's month overflow: from 2024-01 with delta
                // -1 it builds new Date(2024, -1, 1), which is December 2023, giving "2023-12".
                WriteLiteral(@"
    <script>
        function escapeHtml(value) {
            return String(value)
                .replace(/&/g, '&amp;')
                .replace(/</g, '&lt;')
                .replace(/>/g, '&gt;')
                .replace(/""/g, '&quot;')
                .replace(/'/g, '&#39;');
        }

        function cambiarPeriodo(val) {
            if (!val) return;
            localStorage.setItem('dashboard_periodo', val); // Persistir selección
            const parts = val.split('-'); // 2024-03
            window.location.href = `/api/EnlaceComercialPro/inicio?anio=${parts[0]}&mes=${parts[1]}`;
        }

        function cambiarMes(delta) {
            const input = document.getElementById('periodoGlobal');
            if (!input.value) return;
            const [anio, mes] = input.value.split('-').map(Number);
            const date = new Date(anio, (mes - 1) + delta, 1);
            const newVal = `${date.getFullYear()}-${String(date.getMonth() + 1).padStart(2, '0')}`;
            cambiarPeriodo(newVal);
        }

        // ═══════════════════════════════════════════════════════
        // Initialize Premium Dashboard Charts
        // ═══════════════════════════════════════════════════════
        document.addEventListener('DOMContentLoaded', function () {
");
                // From here server values are written straight into the script as JavaScript
                // literals before the charts are built.
                WriteLiteral("            var rawData = ");
#nullable restore
#line 889 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                     // System.Text.Json with default options keeps the C# property names, so the
                     // chart code reads d.Etiqueta, d.Ingresos and d.Egresos in PascalCase, unlike
                     // the camelCase fields it reads from fetch responses. An empty list becomes
                     // [] and the main chart is skipped.
                     Write(Html.Raw(System.Text.Json.JsonSerializer.Serialize(grafica)));

#line default
#line hidden
#nullable disable
                WriteLiteral(";\r\n            var acumulado = ");
#nullable restore
#line 890 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                        Write(Html.Raw(System.Text.Json.JsonSerializer.Serialize(metricas.AcumuladoMensual)));

#line default
#line hidden
#nullable disable
                WriteLiteral(";\r\n            var metaVentas = ");
#nullable restore
#line 891 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                       // Goal and actual figures are written as bare invariant-culture numbers so
                       // they form valid JavaScript number literals such as 150000.00; a comma
                       // decimal separator would break the statement.
                       Write(Html.Raw(metricas.MetaVentasMes.ToString(System.Globalization.CultureInfo.InvariantCulture)));

#line default
#line hidden
#nullable disable
                WriteLiteral(";\r\n            var ventasMes = ");
#nullable restore
#line 892 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                       // Month sales, the numerator of the sales gauge.
                       Write(Html.Raw(metricas.VentasMes.ToString(System.Globalization.CultureInfo.InvariantCulture)));

#line default
#line hidden
#nullable disable
                WriteLiteral(";\r\n            var metaCobranza = ");
#nullable restore
#line 893 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                          // Collection goal, the denominator of the collection gauge; zero or less
                          // means that gauge is not drawn.
                          Write(Html.Raw(metricas.MetaCobranzaMes.ToString(System.Globalization.CultureInfo.InvariantCulture)));

#line default
#line hidden
#nullable disable
                WriteLiteral(";\r\n            var cobranzaMes = ");
#nullable restore
#line 894 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
                        // Month collections, the numerator of the collection gauge.
                        Write(Html.Raw(metricas.CobranzaMes.ToString(System.Globalization.CultureInfo.InvariantCulture)));

#line default
#line hidden
#nullable disable
                // The main chart draws only when the canvas exists and at least one data point
                // arrived. Each gradient spans the first 280 pixels, the wrapper's height, fading
                // from the strongest tint at the top to transparent at the bottom.
                WriteLiteral(@";

            // ── 1. GRÁFICA PRINCIPAL: Área con gradiente y gap visual ──
            var ctxMain = document.getElementById('mainChart');
            if (ctxMain && rawData && rawData.length > 0) {
                var ctx2d = ctxMain.getContext('2d');

                // Gradiente Ventas (indigo → transparente)
                var gradVentas = ctx2d.createLinearGradient(0, 0, 0, 280);
                gradVentas.addColorStop(0, 'rgba(99, 102, 241, 0.35)');
                gradVentas.addColorStop(0.7, 'rgba(99, 102, 241, 0.08)');
                gradVentas.addColorStop(1, 'rgba(99, 102, 241, 0)');

                // Gradiente Cobranza (emerald → transparente)
                var gradCobranza = ctx2d.createLinearGradient(0, 0, 0, 280);
                gradCobranza.addColorStop(0, 'rgba(16, 185, 129, 0.25)');
                gradCobranza.addColorStop(0.7, 'rgba(16, 185, 129, 0.05)');
                gradCobranza.addColorStop(1, 'rgba(16, 185, 129, 0)');

                // Gradiente Gap/Br");
                // Three datasets: sales from Ingresos, collections read from the Egresos field,
                // and a second copy of the sales values with an invisible line. That copy's fill:
                // '-1' fills down to the dataset before it, shading the band between sales and
                // collections in red.
                WriteLiteral(@"echa (rojo suave)
                var gradGap = ctx2d.createLinearGradient(0, 0, 0, 280);
                gradGap.addColorStop(0, 'rgba(239, 68, 68, 0.15)');
                gradGap.addColorStop(1, 'rgba(239, 68, 68, 0.02)');

                new Chart(ctxMain, {
                    type: 'line',
                    data: {
                        labels: rawData.map(function(d) { return d.Etiqueta; }),
                        datasets: [
                            {
                                label: 'Facturación / Ventas',
                                data: rawData.map(function(d) { return d.Ingresos; }),
                                borderColor: '#6366f1',
                                backgroundColor: gradVentas,
                                fill: 'origin',
                                tension: 0.4,
                                borderWidth: 3,
                                pointRadius: 5,
                                pointBackgroundColor: '#6366f1',
         ");
                // Collections use rounded-square points and a slightly thinner line than sales so
                // the two series stay distinguishable where they overlap.
                WriteLiteral(@"                       pointBorderColor: '#fff',
                                pointBorderWidth: 2,
                                pointHoverRadius: 8,
                                pointHoverBorderWidth: 3
                            },
                            {
                                label: 'Cobranza',
                                data: rawData.map(function(d) { return d.Egresos; }),
                                borderColor: '#10b981',
                                backgroundColor: gradCobranza,
                                fill: 'origin',
                                tension: 0.4,
                                borderWidth: 2.5,
                                pointRadius: 4,
                                pointBackgroundColor: '#10b981',
                                pointBorderColor: '#fff',
                                pointBorderWidth: 2,
                                pointHoverRadius: 7,
                                pointStyle: 'rectRounded");
                // The gap dataset has no points and no hover radius, so it contributes only the
                // shaded band between the two lines.
                WriteLiteral(@"'
                            },
                            {
                                label: 'Brecha (Pendiente)',
                                data: rawData.map(function(d) { return d.Ingresos; }),
                                borderColor: 'transparent',
                                backgroundColor: gradGap,
                                fill: '-1',
                                tension: 0.4,
                                borderWidth: 0,
                                pointRadius: 0,
                                pointHoverRadius: 0
                            }
                        ]
                    },
                    options: {
                        responsive: true,
                        maintainAspectRatio: false,
                        interaction: { mode: 'index', intersect: false },
                        plugins: {
                            legend: { display: false },
                            tooltip: {
                           ");
                // Index interaction shows all datasets for the hovered label in one tooltip;
                // labels for the gap dataset are dropped by returning null for index 2, and
                // amounts use es-MX grouping with at least two decimals.
                WriteLiteral(@"     backgroundColor: 'rgba(30,41,59,0.95)',
                                titleFont: { weight: 'bold', size: 13 },
                                bodyFont: { size: 12 },
                                padding: 14,
                                cornerRadius: 10,
                                displayColors: true,
                                callbacks: {
                                    label: function(ctx) {
                                        if (ctx.datasetIndex === 2) return null;
                                        var val = '$' + ctx.parsed.y.toLocaleString('es-MX', {minimumFractionDigits:2});
                                        return ctx.dataset.label + ': ' + val;
                                    },
                                    afterBody: function(tooltipItems) {
                                        if (tooltipItems.length < 2) return '';
                                        var ventas = tooltipItems[0].parsed.y;
                                ");
                // afterBody takes sales and collections from the first two tooltip items: 100,000
                // and 80,000 give "Brecha: $20,000.00" and "Eficiencia: 80.0%". With zero sales
                // the efficiency prints as 0 instead of dividing by zero, and with fewer than two
                // items nothing is added.
                WriteLiteral(@"        var cobranza = tooltipItems[1].parsed.y;
                                        var diff = ventas - cobranza;
                                        var pct = ventas > 0 ? ((cobranza / ventas) * 100).toFixed(1) : 0;
                                        return '\n─────────────────\nBrecha: $' + diff.toLocaleString('es-MX', {minimumFractionDigits:2}) + '\nEficiencia: ' + pct + '%';
                                    }
                                }
                            }
                        },
                        scales: {
                            y: {
                                beginAtZero: true,
                                border: { display: false },
                                ticks: {
                                    callback: function(value) {
                                        if (value >= 1000000) return '$' + (value/1000000).toFixed(1) + 'M';
                                        if (value >= 1000) return '$' + (value/1000).toFixed");
                // Axis ticks are abbreviated: 1,500,000 becomes $1.5M, 25,000 becomes $25K with no
                // decimals, and values under 1,000 print in full with locale grouping.
                WriteLiteral(@"(0) + 'K';
                                        return '$' + value.toLocaleString();
                                    },
                                    font: { size: 11, weight: '600' },
                                    color: '#94a3b8'
                                },
                                grid: { color: 'rgba(241,245,249,0.8)', drawBorder: false }
                            },
                            x: {
                                grid: { display: false },
                                border: { display: false },
                                ticks: { font: { size: 12, weight: '700' }, color: '#475569' }
                            }
                        }
                    }
                });
            }

            // ── 2. GAUGE RADIAL: Meta de Ventas ──
            function crearGauge(canvasId, labelId, subId, valor, meta, colorBase) {
                var canvas = document.getElementById(canvasId);
                if (!canvas || met");
                // crearGauge returns without drawing when the canvas is missing or the goal is
                // zero or negative. The percentage is capped at 100, and its colour bands differ
                // from the KPI bars: 85 and above green, 60 to under 85 amber, below 60 red.
                // Example: 45,000 of 60,000 is 75%, amber. The doughnut's two slices are the
                // percentage and its remainder, e.g. [75, 25].
                WriteLiteral(@"a <= 0) return;
                var pct = Math.min((valor / meta) * 100, 100);
                var colorFill = pct >= 85 ? '#10b981' : (pct >= 60 ? '#f59e0b' : '#ef4444');

                document.getElementById(labelId).textContent = pct.toFixed(0) + '%';
                document.getElementById(labelId).style.color = colorFill;

                var subEl = document.getElementById(subId);
                if (subEl) subEl.textContent = '$' + valor.toLocaleString('es-MX', {minimumFractionDigits:0}) + ' / $' + meta.toLocaleString('es-MX', {minimumFractionDigits:0});

                new Chart(canvas, {
                    type: 'doughnut',
                    data: {
                        datasets: [{
                            data: [pct, 100 - pct],
                            backgroundColor: [colorFill, 'rgba(226,232,240,0.4)'],
                            borderWidth: 0,
                            borderRadius: 6
                        }]
                    },
                    ");
                // rotation -90 with circumference 180 turns the doughnut into a top half-circle,
                // and cutout 78% keeps the arc thin so the percentage label overlaid in the markup
                // stays readable; tooltips are disabled because the slices carry no labels.
                WriteLiteral(@"options: {
                        responsive: true,
                        maintainAspectRatio: true,
                        rotation: -90,
                        circumference: 180,
                        cutout: '78%',
                        plugins: { legend: { display: false }, tooltip: { enabled: false } }
                    }
                });
            }

            crearGauge('gaugeVentas', 'gaugeVentasLabel', 'gaugeVentasSub', ventasMes, metaVentas, '#6366f1');
            crearGauge('gaugeCobranza', 'gaugeCobranzaLabel', 'gaugeCobranzaSub', cobranzaMes, metaCobranza, '#10b981');
        });

        function cambiarAnio(delta) {
            const input = document.getElementById('periodoGlobal');
            if (!input.value) return;
            const [anio, mes] = input.value.split('-').map(Number);
            // Si vamos al año anterior, forzamos Diciembre según lo solicitado.
            // Si vamos al año siguiente, forzamos Enero para balancear la experiencia.
 ");
                // cambiarAnio jumps whole years and sets the month by direction: back lands on
                // December, forward on January, so from 2024-05 the value -1 gives 2023-12 and +1
                // gives 2025-01. irMesActual builds today's yyyy-MM from the browser clock. The
                // self-running block redirects a page opened without both anio and mes to the
                // period last stored by cambiarPeriodo; with nothing stored, the server's default
                // period stays.
                WriteLiteral(@"           let newAnio = anio + delta;
            let newMes = (delta < 0) ? 12 : 1; 
            const newVal = `${newAnio}-${String(newMes).padStart(2, '0')}`;
            cambiarPeriodo(newVal);
        }

        function irMesActual() {
            const today = new Date();
            const newVal = `${today.getFullYear()}-${String(today.getMonth() + 1).padStart(2, '0')}`;
            cambiarPeriodo(newVal);
        }

        // Auto-persist: si cargamos sin parámetros, buscar en localStorage
        (function() {
            const params = new URLSearchParams(window.location.search);
            if (!params.has('mes') || !params.has('anio')) {
                const saved = localStorage.getItem('dashboard_periodo');
                if (saved) {
                    const [anio, mes] = saved.split('-');
                    window.location.href = `/api/EnlaceComercialPro/inicio?anio=${anio}&mes=${mes}`;
                }
            }
        })();

        let chartPlantasInstance");
                // chartPlantasInstance is shared by all the detail functions, so each can destroy
                // the per-plant chart left by an earlier opening before the canvas is reused.
                // verDetalleCliente sets the title, resets that chart and the full-width layout,
                // shows a spinner row and opens the modal before any fetch, so the user sees
                // progress while the requests run.
                WriteLiteral(@" = null;

        async function verDetalleCliente(idCliente, nombre, tipo) {
            const modal = new bootstrap.Modal(document.getElementById('modalDetalleCliente'));
            const container = document.getElementById('listaFacturasCliente');
            const sub = document.getElementById('modalClienteSub');
            const colGrafica = document.getElementById('col-grafica-plantas');
            const colTabla = document.getElementById('col-tabla-docs');
            
            document.getElementById('modalClienteLabel').innerText = nombre;
            
            // Reset modal state
            if (chartPlantasInstance) { chartPlantasInstance.destroy(); chartPlantasInstance = null; }
            colGrafica.classList.add('d-none');
            colTabla.className = 'col-lg-12';
            
            sub.innerText = tipo === 'factura' ? 'Listado de facturas del periodo.' : 'Listado de contra recibos del periodo.';
            container.innerHTML = `<tr><td colspan=""4"" class=");
                // mes and anio are read back from the month input, so the modal matches the period
                // the page was rendered for. Type 'factura' calls detalle-cliente; any other type
                // calls detalle-cr-cliente.
                WriteLiteral(@"""text-center py-4""><div class=""spinner-border spinner-border-sm text-primary""></div> Cargando...</td></tr>`;
            modal.show();

            try {
                const mes = document.getElementById('periodoGlobal').value.split('-')[1];
                const anio = document.getElementById('periodoGlobal').value.split('-')[0];
                const endpoint = tipo === 'factura' ? 'detalle-cliente' : 'detalle-cr-cliente';
                
                // Cargar tabla
                const response = await fetch(`/api/EnlaceComercialPro/inicio/${endpoint}?idCliente=${idCliente}&mes=${mes}&anio=${anio}`);
                const data = await response.json();

                // Cargar gráfica de plantas si es CR
                if (tipo === 'cr') {
                    const resPlantas = await fetch(`/api/EnlaceComercialPro/inicio/plantas-cliente?idCliente=${idCliente}&mes=${mes}&anio=${anio}`);
                    const dataPlantas = await resPlantas.json();
                    
         ");
                // The plant column appears, and the table narrows to col-lg-7, only when the plant
                // request returns rows. That request runs before the empty-table check, so a chart
                // can sit next to the "no documents" message.
                WriteLiteral(@"           if (dataPlantas.length > 0) {
                        colGrafica.classList.remove('d-none');
                        colTabla.className = 'col-lg-7';
                        renderChartPlantas(dataPlantas);
                    }
                }

                if (data.length === 0) {
                    container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-muted"">No hay documentos registrados en este periodo.</td></tr>`;
                    return;
                }

                container.innerHTML = data.map(f => `
                    <tr>
                        <td class=""fw-bold fs-7"">${escapeHtml(f.folio)}</td>
                        <td class=""text-muted small"">${new Date(f.fecha).toLocaleDateString()}</td>
                        <td class=""text-end fw-bold"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(f.monto)}</td>
                        <td>
                            <span class=""badge-p badge-${
                         ");
                // Status badge mapping, case-insensitive: pagado gives success, cancelado danger,
                // borrador a muted light badge, anything else warning. Folio and status go through
                // escapeHtml; the date uses the browser locale and the amount is formatted as MXN.
                WriteLiteral(@"       f.estado.toLowerCase() === 'pagado' ? 'success' : 
                                f.estado.toLowerCase() === 'cancelado' ? 'danger' :
                                f.estado.toLowerCase() === 'borrador' ? 'light text-muted border' : 'warning'
                            }"">${escapeHtml(f.estado)}</span>
                        </td>
                    </tr>
                `).join('');

            } catch (error) {
                container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-danger"">Error al cargar datos.</td></tr>`;
            }
        }

        async function verDetalleVentas() {
            const modal = new bootstrap.Modal(document.getElementById('modalDetalleCliente'));
            const container = document.getElementById('listaFacturasCliente');
            const sub = document.getElementById('modalClienteSub');
            const colGrafica = document.getElementById('col-grafica-plantas');
            const colTabla = document.getElementById('col-tabla-doc");
                // verDetalleVentas groups invoices by client while iterating. A new group starts
                // only when f.cliente differs from the previous row, so the endpoint's rows need
                // to arrive ordered by client; a client appearing in two separate runs would get
                // two headers.
                WriteLiteral(@"s');
            const thCliente = document.getElementById('th-cliente-modal');

            document.getElementById('modalClienteLabel').innerText = ""Ventas del Mes (Detalle)"";
            sub.innerText = ""Listado de todas las facturas emitidas en el periodo."";
            
            if (chartPlantasInstance) { chartPlantasInstance.destroy(); chartPlantasInstance = null; }
            colGrafica.classList.add('d-none');
            colTabla.className = 'col-lg-12';
            thCliente.innerHTML = ""CLIENTE / FECHA"";
            
            container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4""><div class=""spinner-border spinner-border-sm text-primary""></div> Cargando...</td></tr>`;
            modal.show();

            try {
                const mes = document.getElementById('periodoGlobal').value.split('-')[1];
                const anio = document.getElementById('periodoGlobal').value.split('-')[0];
                const response = await fetch(`/api/EnlaceComercialPro/in");
                // The group header's total is montoTotal from the first row of each run, not a sum
                // of the rows, so it relies on each row carrying the client total.
                WriteLiteral(@"icio/facturas-periodo?mes=${mes}&anio=${anio}`);
                const data = await response.json();

                if (data.length === 0) {
                    container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-muted"">No hay facturas registradas en este periodo.</td></tr>`;
                    return;
                }

                if (data.length === 0) {
                    container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-muted"">No hay facturas registradas en este periodo.</td></tr>`;
                    return;
                }

                let currentClient = """";
                let groupIdx = 0;
                let html = """";
                
                data.forEach(f => {
                    if (f.cliente !== currentClient) {
                        currentClient = f.cliente;
                        groupIdx++;
                        html += `
                            <tr class=""group-header bg-light border-top"" oncli");
                // Header and invoice rows share the key grp-N: the header passes it to toggleGroup
                // and each invoice row carries it as a class, starting hidden with d-none.
                // groupIdx rises per client, so the first client's rows are grp-1.
                WriteLiteral(@"ck=""toggleGroup('grp-${groupIdx}', this)"">
                                <td colspan=""4"" class=""py-2"">
                                    <div class=""d-flex align-items-center justify-content-between"">
                                        <div class=""d-flex align-items-center gap-2"">
                                            <i class=""fa fa-chevron-right text-muted small me-1""></i>
                                            <i class=""fa fa-user-tie text-primary small""></i>
                                            <span class=""fw-bold text-dark small text-uppercase"">${escapeHtml(f.cliente)}</span>
                                        </div>
                                        <div class=""d-flex align-items-center gap-3"">
                                            <span class=""fw-bold text-primary"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN', maximumFractionDigits:0}).format(f.montoTotal)}</span>
                                            <span class=""badge bg-white tex");
                // Badge precedence: cancelled, by flag or by status, first; then draft; otherwise
                // a paid badge or a warning badge showing the raw status text. A missing estado is
                // treated as an empty string here.
                WriteLiteral(@"t-dark border fw-bold"" style=""font-size: 0.65rem;"">VER FACTURAS</span>
                                        </div>
                                    </div>
                                </td>
                            </tr>`;
                    }
                    let statusBadges = """";
                    const est = (f.estado || """").toLowerCase();
                    if (f.esCancelada || est === 'cancelado') {
                        statusBadges = `<span class=""badge bg-danger ms-1"" style=""font-size: 0.6rem;"">CANCELADA</span>`;
                    } else if (est === 'borrador') {
                        statusBadges = `<span class=""badge bg-light text-muted border ms-1"" style=""font-size: 0.6rem;"">BORRADOR</span>`;
                    } else {
                        const color = est === 'pagado' ? 'success' : 'warning';
                        statusBadges = `<span class=""badge-p badge-${color} small"" style=""font-size: 0.6rem;"">${escapeHtml(f.estado)}</span>`;
                    }

     ");
                // The stamped badge depends only on whether a uuid is present, and the contra
                // recibo badge only on a truthy id, so 0 or null show none. Cancelled rows are
                // faded and struck through.
                WriteLiteral(@"               let satBadge = f.uuid ? 
                        `<span class=""badge bg-info text-white ms-1"" style=""font-size: 0.6rem;"" title=""${escapeHtml(f.uuid)}""><i class=""fa fa-certificate me-1""></i>TIMBRADA</span>` :
                        `<span class=""badge bg-secondary ms-1"" style=""font-size: 0.6rem;""><i class=""fa fa-file-code me-1""></i>SIN TIMBRAR</span>`;
                    
                    let crBadge = f.idContraRecibo ? 
                        `<span class=""badge bg-dark ms-1"" style=""font-size: 0.6rem;""><i class=""fa fa-receipt me-1""></i>C.R. #${f.idContraRecibo}</span>` : """";

                    html += `
                        <tr class=""grp-${groupIdx} d-none ${f.esCancelada ? 'opacity-50 text-decoration-line-through' : ''}"">
                            <td class=""fw-bold fs-7 ps-4"">${escapeHtml(f.folio)}</td>
                            <td class=""text-muted small"">${new Date(f.fecha).toLocaleDateString()}</td>
                            <td class=""text-end fw-bold ${f.esCancelada ? 'text-muted'");
                // encodeURIComponent leaves apostrophes as they are, so they are replaced with
                // %27; otherwise an apostrophe in a folio would close the single-quoted string
                // inside the onclick attribute.
                WriteLiteral(@" : ''}"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(f.monto)}</td>
                            <td>
                                 ${statusBadges}
                                 ${satBadge}
                                 ${crBadge}
                                 <button class=""btn btn-sm btn-link p-0 ms-2"" onclick=""window.location.href='/api/EnlaceComercialPro/facturacion-express?folio=${encodeURIComponent(f.folio).replace(/'/g, '%27')}'"">
                                    <i class=""fa fa-external-link-alt text-primary small""></i>
                                 </button>
                            </td>
                        </tr>`;
                });
                
                container.innerHTML = html;

            } catch (error) {
                container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-danger"">Error al cargar datos.</td></tr>`;
            }
        }

        async function verDetalleCanceladas() {
            const modal = new bootstrap.M");
                // verDetalleCanceladas follows the same reset, spinner and fetch pattern against
                // canceladas-periodo, with grp-c- prefixed group keys.
                WriteLiteral(@"odal(document.getElementById('modalDetalleCliente'));
            const container = document.getElementById('listaFacturasCliente');
            const sub = document.getElementById('modalClienteSub');
            const colGrafica = document.getElementById('col-grafica-plantas');
            const colTabla = document.getElementById('col-tabla-docs');
            const thCliente = document.getElementById('th-cliente-modal');

            document.getElementById('modalClienteLabel').innerText = ""Ventas Canceladas (Detalle)"";
            sub.innerText = ""Listado de facturas canceladas en el periodo."";
            
            if (chartPlantasInstance) { chartPlantasInstance.destroy(); chartPlantasInstance = null; }
            colGrafica.classList.add('d-none');
            colTabla.className = 'col-lg-12';
            thCliente.innerHTML = ""CLIENTE / FECHA"";
            
            container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4""><div class=""spinner-border spinner-border-sm tex");
                // Period parameters come from the month input exactly as in the sales detail.
                WriteLiteral(@"t-primary""></div> Cargando...</td></tr>`;
            modal.show();

            try {
                const mes = document.getElementById('periodoGlobal').value.split('-')[1];
                const anio = document.getElementById('periodoGlobal').value.split('-')[0];
                const response = await fetch(`/api/EnlaceComercialPro/inicio/canceladas-periodo?mes=${mes}&anio=${anio}`);
                const data = await response.json();

                if (data.length === 0) {
                    container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-muted"">No hay facturas canceladas registradas en este periodo.</td></tr>`;
                    return;
                }

                let currentClient = """";
                let groupIdx = 0;
                let html = """";
                
                data.forEach(f => {
                    if (f.cliente !== currentClient) {
                        currentClient = f.cliente;
                        groupIdx++;
   ");
                WriteLiteral(@"                     html += `
                            <tr class=""group-header bg-light border-top"" onclick=""toggleGroup('grp-c-${groupIdx}', this)"">
                                <td colspan=""4"" class=""py-2"">
                                    <div class=""d-flex align-items-center justify-content-between"">
                                        <div class=""d-flex align-items-center gap-2"">
                                            <i class=""fa fa-chevron-right text-muted small me-1""></i>
                                            <i class=""fa fa-user-tie text-primary small""></i>
                                            <span class=""fw-bold text-dark small text-uppercase"">${escapeHtml(f.cliente)}</span>
                                        </div>
                                        <div class=""d-flex align-items-center gap-3"">
                                            <span class=""fw-bold text-primary"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN', maximumFractionDigi");
                // Here the contra recibo badge requires an id greater than zero, and the stamp
                // badge is a compact mark with a fixed tooltip instead of the uuid.
                WriteLiteral(@"ts:0}).format(f.montoTotal)}</span>
                                            <span class=""badge bg-white text-dark border fw-bold"" style=""font-size: 0.65rem;"">VER FACTURAS</span>
                                        </div>
                                    </div>
                                </td>
                            </tr>`;
                    }
                    
                    const statusBadges = `<span class=""badge-p badge-danger"">${escapeHtml(f.estado)}</span>`;
                    const satBadge = f.uuid ? `<span class=""badge bg-light text-primary border border-primary ms-1"" style=""font-size: 0.6rem;"" title=""Timbrado SAT""><i class=""fa fa-check-circle""></i> SAT</span>` : """";
                    const crBadge = f.idContraRecibo > 0 ? `<span class=""badge bg-dark ms-1"" style=""font-size: 0.6rem;""><i class=""fa fa-receipt me-1""></i>C.R. #${f.idContraRecibo}</span>` : """";

                    html += `
                        <tr class=""grp-c-${groupIdx} d-none opacity-50 text-decora");
                // Every row is drawn faded and struck through, since this list holds only
                // cancelled invoices.
                WriteLiteral(@"tion-line-through"">
                            <td class=""fw-bold fs-7 ps-4"">${escapeHtml(f.folio)}</td>
                            <td class=""text-muted small"">${new Date(f.fecha).toLocaleDateString()}</td>
                            <td class=""text-end fw-bold text-muted"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(f.monto)}</td>
                            <td>
                                 ${statusBadges}
                                 ${satBadge}
                                 ${crBadge}
                                 <button class=""btn btn-sm btn-link p-0 ms-2"" onclick=""window.location.href='/api/EnlaceComercialPro/facturacion-express?folio=${encodeURIComponent(f.folio).replace(/'/g, '%27')}'"">
                                    <i class=""fa fa-external-link-alt text-primary small""></i>
                                 </button>
                            </td>
                        </tr>`;
                });
                
                container.innerHTML = html;

            } catch ");
                WriteLiteral(@"(error) {
                container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-danger"">Error al cargar datos.</td></tr>`;
            }
        }

        async function verDetalleFraude() {
            const modal = new bootstrap.Modal(document.getElementById('modalDetalleCliente'));
            const container = document.getElementById('listaFacturasCliente');
            const sub = document.getElementById('modalClienteSub');
            const colGrafica = document.getElementById('col-grafica-plantas');
            const colTabla = document.getElementById('col-tabla-docs');
            const thCliente = document.getElementById('th-cliente-modal');

            document.getElementById('modalClienteLabel').innerText = ""Auditoría: Facturas Canceladas a Destiempo"";
            sub.innerText = ""Listado de ventas que inflaron la meta y se cancelaron en el futuro."";
            
            if (chartPlantasInstance) { chartPlantasInstance.destroy(); chartPlantasInstance = null; ");
                // verDetalleFraude relabels the second column as the cancellation date and uses
                // grp-f- keys; headers and spinner use danger styling to match the alert that
                // opens it.
                WriteLiteral(@"}
            colGrafica.classList.add('d-none');
            colTabla.className = 'col-lg-12';
            thCliente.innerHTML = ""CLIENTE / FECHA CANCELACIÓN"";
            
            container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4""><div class=""spinner-border spinner-border-sm text-danger""></div> Cargando...</td></tr>`;
            modal.show();

            try {
                const mes = document.getElementById('periodoGlobal').value.split('-')[1];
                const anio = document.getElementById('periodoGlobal').value.split('-')[0];
                const response = await fetch(`/api/EnlaceComercialPro/inicio/auditoria-fraude-periodo?mes=${mes}&anio=${anio}`);
                const data = await response.json();

                if (data.length === 0) {
                    container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-muted"">No se detectaron movimientos anómalos.</td></tr>`;
                    return;
                }

                ");
                // Grouping again starts a new header whenever the client name changes from the
                // previous row.
                WriteLiteral(@"let currentClient = """";
                let groupIdx = 0;
                let html = """";
                
                data.forEach(f => {
                    if (f.cliente !== currentClient) {
                        currentClient = f.cliente;
                        groupIdx++;
                        html += `
                            <tr class=""group-header bg-danger bg-opacity-10 border-top"" onclick=""toggleGroup('grp-f-${groupIdx}', this)"">
                                <td colspan=""4"" class=""py-2"">
                                    <div class=""d-flex align-items-center justify-content-between"">
                                        <div class=""d-flex align-items-center gap-2"">
                                            <i class=""fa fa-chevron-right text-danger small me-1""></i>
                                            <i class=""fa fa-user-secret text-danger small""></i>
                                            <span class=""fw-bold text-danger small text-uppercase"">${escapeHtml(f.cliente)}</span>");
                WriteLiteral(@"
                                        </div>
                                        <div class=""d-flex align-items-center gap-3"">
                                            <span class=""fw-bold text-danger"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN', maximumFractionDigits:0}).format(f.montoTotal)}</span>
                                            <span class=""badge bg-danger text-white border fw-bold"" style=""font-size: 0.65rem;"">VER FACTURAS</span>
                                        </div>
                                    </div>
                                </td>
                            </tr>`;
                    }
                    
                    const statusBadges = `<span class=""badge-p badge-danger"">CANCELADA POSTERIOR</span>`;
                    
                    html += `
                        <tr class=""grp-f-${groupIdx} d-none bg-light"">
                            <td class=""fw-bold fs-7 ps-4 text-danger"">${escapeHtml(f.folio)}</td>");
                // The date cell is labelled as the cancellation date; which date f.fecha actually
                // holds is decided by auditoria-fraude-periodo.
                WriteLiteral(@"
                            <td class=""text-danger small fw-bold"">Cancelada el: ${new Date(f.fecha).toLocaleDateString()}</td>
                            <td class=""text-end fw-bold text-danger"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(f.monto)}</td>
                            <td>
                                 ${statusBadges}
                                 <button class=""btn btn-sm btn-link p-0 ms-2"" onclick=""window.location.href='/api/EnlaceComercialPro/facturacion-express?folio=${encodeURIComponent(f.folio).replace(/'/g, '%27')}'"">
                                    <i class=""fa fa-external-link-alt text-danger small""></i>
                                 </button>
                            </td>
                        </tr>`;
                });
                
                container.innerHTML = html;

            } catch (error) {
                container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-danger"">Error al cargar datos.</td></tr>`;
            }");
                // verDetalleNotasCredito lists credit notes with grp-nc- keys; its rows carry only
                // status and stamp badges and no link button.
                WriteLiteral(@"
        }

        async function verDetalleNotasCredito() {
            const modal = new bootstrap.Modal(document.getElementById('modalDetalleCliente'));
            const container = document.getElementById('listaFacturasCliente');
            const sub = document.getElementById('modalClienteSub');
            const colGrafica = document.getElementById('col-grafica-plantas');
            const colTabla = document.getElementById('col-tabla-docs');
            const thCliente = document.getElementById('th-cliente-modal');

            document.getElementById('modalClienteLabel').innerText = ""Ventas Nota de Credito (Detalle)"";
            sub.innerText = ""Listado de notas de crédito aplicadas en el periodo."";
            
            if (chartPlantasInstance) { chartPlantasInstance.destroy(); chartPlantasInstance = null; }
            colGrafica.classList.add('d-none');
            colTabla.className = 'col-lg-12';
            thCliente.innerHTML = ""CLIENTE / FECHA"";
            
         ");
                WriteLiteral(@"   container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4""><div class=""spinner-border spinner-border-sm text-primary""></div> Cargando...</td></tr>`;
            modal.show();

            try {
                const mes = document.getElementById('periodoGlobal').value.split('-')[1];
                const anio = document.getElementById('periodoGlobal').value.split('-')[0];
                const response = await fetch(`/api/EnlaceComercialPro/inicio/notas-credito-periodo?mes=${mes}&anio=${anio}`);
                const data = await response.json();

                if (data.length === 0) {
                    container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-muted"">No hay notas de crédito registradas en este periodo.</td></tr>`;
                    return;
                }

                let currentClient = """";
                let groupIdx = 0;
                let html = """";
                
                data.forEach(f => {
                    if (f.cli");
                WriteLiteral(@"ente !== currentClient) {
                        currentClient = f.cliente;
                        groupIdx++;
                        html += `
                            <tr class=""group-header bg-light border-top"" onclick=""toggleGroup('grp-nc-${groupIdx}', this)"">
                                <td colspan=""4"" class=""py-2"">
                                    <div class=""d-flex align-items-center justify-content-between"">
                                        <div class=""d-flex align-items-center gap-2"">
                                            <i class=""fa fa-chevron-right text-muted small me-1""></i>
                                            <i class=""fa fa-user-tie text-primary small""></i>
                                            <span class=""fw-bold text-dark small text-uppercase"">${escapeHtml(f.cliente)}</span>
                                        </div>
                                        <div class=""d-flex align-items-center gap-3"">
                                            <s");
                // The stamp badge appears only when a uuid is present.
                WriteLiteral(@"pan class=""fw-bold text-primary"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN', maximumFractionDigits:0}).format(f.montoTotal)}</span>
                                            <span class=""badge bg-white text-dark border fw-bold"" style=""font-size: 0.65rem;"">VER DETALLE</span>
                                        </div>
                                    </div>
                                </td>
                            </tr>`;
                    }
                    
                    const statusBadges = `<span class=""badge-p badge-info"">${escapeHtml(f.estado)}</span>`;
                    const satBadge = f.uuid ? `<span class=""badge bg-light text-primary border border-primary ms-1"" style=""font-size: 0.6rem;"" title=""Timbrado SAT""><i class=""fa fa-check-circle""></i> SAT</span>` : """";

                    html += `
                        <tr class=""grp-nc-${groupIdx} d-none"">
                            <td class=""fw-bold fs-7 ps-4"">${escapeHtml(f.folio)}</td>
                     ");
                WriteLiteral(@"       <td class=""text-muted small"">${new Date(f.fecha).toLocaleDateString()}</td>
                            <td class=""text-end fw-bold text-info"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(f.monto)}</td>
                            <td>
                                 ${statusBadges}
                                 ${satBadge}
                            </td>
                        </tr>`;
                });
                
                container.innerHTML = html;

            } catch (error) {
                container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-danger"">Error al cargar datos.</td></tr>`;
            }
        }

        function toggleGroup(groupId, el) {
            const rows = document.querySelectorAll('.' + groupId);
            if (rows.length === 0) return;
            
            const isClosing = !rows[0].classList.contains('d-none');
            
            rows.forEach(r => {
                if");
                // toggleGroup decides from the first matching row: if it is visible, the whole
                // group closes; a key with no rows does nothing. Closing also goes one level down:
                // a hidden row whose onclick calls toggleGroup has its own key parsed from the
                // first quoted argument, and those rows are hidden too. Closing client v-c-3 thus
                // hides its contra recibo rows and the invoices under each. 'expanded' on the
                // clicked header rotates its chevron.
                WriteLiteral(@" (isClosing) {
                    r.classList.add('d-none');
                    r.classList.remove('expanded');
                    
                    // Lógica recursiva simple: si la fila que estamos ocultando tiene su propio toggleGroup, ocultar también sus hijos
                    const onClick = r.getAttribute('onclick');
                    if (onClick && onClick.includes('toggleGroup')) {
                        const match = onClick.match(/'([^']+)'/);
                        if (match && match[1]) {
                            const subGroupId = match[1];
                            document.querySelectorAll('.' + subGroupId).forEach(sr => sr.classList.add('d-none'));
                            r.classList.remove('expanded');
                        }
                    }
                } else {
                    r.classList.remove('d-none');
                }
            });
            el.classList.toggle('expanded', !isClosing);
        }


        async function ve");
                // verDetallePagos lists received payments grouped by client; each payment row is
                // itself clickable and expands the invoices it settled through
                // toggleFacturasPagadas, keyed by financialOperationID.
                WriteLiteral(@"rDetallePagos() {
            const modal = new bootstrap.Modal(document.getElementById('modalDetalleCliente'));
            const container = document.getElementById('listaFacturasCliente');
            const sub = document.getElementById('modalClienteSub');
            const colGrafica = document.getElementById('col-grafica-plantas');
            const colTabla = document.getElementById('col-tabla-docs');
            const thCliente = document.getElementById('th-cliente-modal');

            document.getElementById('modalClienteLabel').innerText = ""Cobranza del Mes (Pagos)"";
            sub.innerText = ""Listado de complementos de pago recibidos y validados."";
            
            if (chartPlantasInstance) { chartPlantasInstance.destroy(); chartPlantasInstance = null; }
            colGrafica.classList.add('d-none');
            colTabla.className = 'col-lg-12';
            thCliente.innerHTML = ""CLIENTE / FECHA"";
            
            container.innerHTML = `<tr><td colspan=""4"" class=");
                WriteLiteral(@"""text-center py-4""><div class=""spinner-border spinner-border-sm text-primary""></div> Cargando...</td></tr>`;
            modal.show();

            try {
                const mes = document.getElementById('periodoGlobal').value.split('-')[1];
                const anio = document.getElementById('periodoGlobal').value.split('-')[0];
                const response = await fetch(`/api/EnlaceComercialPro/inicio/pagos-periodo?mes=${mes}&anio=${anio}`);
                const data = await response.json();

                if (data.length === 0) {
                    container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-muted"">No hay pagos registrados en este periodo.</td></tr>`;
                    return;
                }

                let currentClient = """";
                let groupIdx = 0;
                let html = """";
                
                data.forEach(p => {
                    if (p.cliente !== currentClient) {
                        currentClient = p.cli");
                // A missing client name prints as 'S/C' in the header, but grouping compares the
                // raw value, so consecutive rows without a client share one group.
                WriteLiteral(@"ente;
                        groupIdx++;
                        html += `
                            <tr class=""group-header bg-light border-top"" onclick=""toggleGroup('grp-p-${groupIdx}', this)"">
                                <td colspan=""4"" class=""py-2"">
                                    <div class=""d-flex align-items-center justify-content-between"">
                                        <div class=""d-flex align-items-center gap-2"">
                                            <i class=""fa fa-chevron-right text-muted small me-1""></i>
                                            <i class=""fa fa-user-tie text-primary small""></i>
                                            <span class=""fw-bold text-dark small text-uppercase"">${escapeHtml(p.cliente || 'S/C')}</span>
                                        </div>
                                        <div class=""d-flex align-items-center gap-3"">
                                            <span class=""fw-bold text-success"">${new Intl.NumberFormat('es-MX'");
                // The group total uses the full MXN pattern with no decimals, while individual
                // rows keep two.
                WriteLiteral(@", {style:'currency', currency:'MXN', maximumFractionDigits:0}).format(p.montoTotal)}</span>
                                            <span class=""badge bg-white text-dark border fw-bold"" style=""font-size: 0.65rem;"">VER PAGOS</span>
                                        </div>
                                    </div>
                                </td>
                            </tr>`;
                    }

                    let statusBadge = p.esCancelada ? 
                        `<span class=""badge bg-danger ms-1"" style=""font-size: 0.6rem;"">CANCELADA</span>` :
                        `<span class=""badge-p badge-success small"" style=""font-size: 0.6rem;"">VALIDADO</span>`;
                    
                    let satBadge = p.uuid ? 
                        `<span class=""badge bg-info text-white ms-1"" style=""font-size: 0.6rem;""><i class=""fa fa-certificate me-1""></i>TIMBRADA</span>` :
                        `<span class=""badge bg-secondary ms-1"" style=""font-size: 0.6rem;""><i cl");
                // Payments without a uuid get a 'SIN TIMBRAR' badge; the UUID line in the date
                // cell appears only when one is present.
                WriteLiteral(@"ass=""fa fa-file-invoice me-1""></i>SIN TIMBRAR</span>`;

                    let uuidDisplay = p.uuid ? 
                        `<div class=""text-muted"" style=""font-size: 0.65rem; font-family: monospace;"">UUID: ${escapeHtml(p.uuid)}</div>` : 
                        '';

                    html += `
                        <tr class=""grp-p-${groupIdx} d-none ${p.esCancelada ? 'opacity-50 text-decoration-line-through' : ''}"" 
                            style=""cursor: pointer;"" onclick=""toggleFacturasPagadas(${p.financialOperationID}, this)"">
                            <td class=""fw-bold fs-7 ps-4"">
                                <i class=""fa fa-caret-right me-2 text-muted""></i>
                                ${escapeHtml(p.folioREP || p.folio)}<br>
                                ${statusBadge}
                                ${satBadge}
                            </td>
                            <td class=""text-muted small"">
                                ${new Date(p.fecha).toLocaleDateString()}
           ");
                // The amount cell greys out for cancelled payments, and the final cell shows a red
                // cross or a green check icon according to esCancelada.
                WriteLiteral(@"                     ${uuidDisplay}
                            </td>

                            <td class=""text-end fw-bold ${p.esCancelada ? 'text-muted' : ''}"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(p.monto)}</td>
                            <td>
                                 <i class=""fa ${p.esCancelada ? 'fa-times-circle text-danger' : 'fa-check-circle text-success'} fs-5""></i>
                            </td>
                        </tr>`;

                });
                
                container.innerHTML = html;

            } catch (error) {
                container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-danger"">Error al cargar datos.</td></tr>`;
            }
        }

        async function toggleFacturasPagadas(id, row) {
            const nextRow = row.nextElementSibling;
            if (nextRow && nextRow.classList.contains('facturas-pagadas-row')) {
                const isHidden = nextRow.classList.");
                // If the row right after the payment is already its detail row, the click just
                // toggles it: classList.toggle returns true when d-none was added, meaning now
                // hidden, and the caret returns to right-pointing. Otherwise a loading row is
                // inserted at once, before the fetch, so a second quick click finds it and toggles
                // it instead of starting another request.
                WriteLiteral(@"toggle('d-none');
                row.querySelector('i.fa-caret-right, i.fa-caret-down').className = isHidden ? 'fa fa-caret-right me-2 text-muted' : 'fa fa-caret-down me-2 text-primary';
                return;
            }

            const loadingRow = document.createElement('tr');
            loadingRow.className = 'facturas-pagadas-row';
            loadingRow.innerHTML = `<td colspan=""4"" class=""py-3 ps-5 bg-white""><i class=""fa fa-spinner fa-spin me-2""></i>Cargando facturas...</td>`;
            row.after(loadingRow);
            row.querySelector('i.fa-caret-right').className = 'fa fa-caret-down me-2 text-primary';

            try {
                const response = await fetch(`/api/EnlaceComercialPro/inicio/facturas-pagadas?id=${id}`);
                const data = await response.json();

                if (data.length === 0) {
                    loadingRow.innerHTML = `<td colspan=""4"" class=""py-3 ps-5 bg-white text-muted small italic"">No se encontraron facturas vinculadas a este pa");
                // crColors assigns palette colours to contra recibo ids in order of first
                // appearance, cycling through the six entries, so the seventh distinct id reuses
                // the first colour. The map is local, so colours restart every time a payment is
                // expanded. An empty result leaves a message in the inserted row, which later
                // clicks toggle.
                WriteLiteral(@"go.</td>`;
                    return;
                }

                const crColors = {};
                const palette = ['#212529', '#0d6efd', '#055160', '#6610f2', '#0a58ca', '#198754'];
                let colorIdx = 0;

                let htmlContent = `
                    <td colspan=""4"" class=""py-2 ps-5 bg-white"">
                        <div class=""border-start border-3 border-primary-subtle ps-3 py-1"">
                            <div class=""text-muted small fw-bold mb-2 text-uppercase"" style=""font-size: 0.65rem;"">Facturas liquidadas con este REP:</div>
                            <table class=""table table-sm table-borderless mb-0"" style=""font-size: 0.75rem;"">
                                <tbody>
                                    ${data.map(f => {
                                        let badgeHtml = """";
                                        if (f.idContraRecibo) {
                                            if (!crColors[f.idContraRecibo]) {
                        ");
                // Invoices without a contra recibo id get no badge and do not advance the colour
                // index.
                WriteLiteral(@"                        crColors[f.idContraRecibo] = palette[colorIdx % palette.length];
                                                colorIdx++;
                                            }
                                            badgeHtml = `<span class=""badge border-0 py-1 px-2 text-white"" style=""font-size: 0.65rem; background-color: ${crColors[f.idContraRecibo]} !important;""><i class=""fa fa-receipt me-1""></i>C.R. #${f.idContraRecibo}</span>`;
                                        }
                                        return `
                                        <tr>
                                            <td class=""fw-bold text-dark"" style=""width: 80px;"">${escapeHtml(f.folio)}</td>
                                            <td class=""text-muted small"">${new Date(f.fecha).toLocaleDateString()}</td>
                                            <td class=""text-end fw-bold text-success"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(f.montoTotal)}</td>
      ");
                // The nested table replaces the loading row's content; on error the same row shows
                // a message and stays available for toggling.
                WriteLiteral(@"                                      <td class=""text-muted text-end"" style=""width: 120px;"">
                                                ${badgeHtml}
                                                <i class=""fa fa-file-invoice text-primary-subtle ms-2""></i>
                                            </td>
                                        </tr>`;
                                    }).join('')}
                                </tbody>
                            </table>
                        </div>
                    </td>`;
                loadingRow.innerHTML = htmlContent;
            } catch (e) {
                loadingRow.innerHTML = `<td colspan=""4"" class=""py-3 ps-5 bg-white text-danger"">Error al cargar facturas.</td>`;
            }
        }



        async function verDetalleVencidoCR() {
            const modal = new bootstrap.Modal(document.getElementById('modalDetalleCliente'));
            const container = document.getElementById('listaFacturasCliente');
   ");
                // verDetalleVencidoCR builds a three-level tree: client header, contra recibo
                // sub-header, invoice rows. Its request carries no period parameters.
                WriteLiteral(@"         const sub = document.getElementById('modalClienteSub');
            const colGrafica = document.getElementById('col-grafica-plantas');
            const colTabla = document.getElementById('col-tabla-docs');
            const thCliente = document.getElementById('th-cliente-modal');

            document.getElementById('modalClienteLabel').innerText = ""C.R. Vencidos (Detalle)"";
            sub.innerText = ""Listado de documentos con fecha de pago expirada (>30 días)."";
            
            if (chartPlantasInstance) { chartPlantasInstance.destroy(); chartPlantasInstance = null; }
            colGrafica.classList.add('d-none');
            colTabla.className = 'col-lg-12';
            thCliente.innerHTML = ""CLIENTE / FECHA C.R."";
            
            container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4""><div class=""spinner-border spinner-border-sm text-primary""></div> Cargando...</td></tr>`;
            modal.show();

            try {
                const response ");
                // Two counters keep keys distinct: groupIdx for clients (v-c-N) and crIdx for
                // contra recibos (v-cr-N). crIdx is only ever incremented, so contra recibo keys
                // stay unique across clients.
                WriteLiteral(@"= await fetch(`/api/EnlaceComercialPro/inicio/vencido-cr-detalle`);
                const data = await response.json();

                if (data.length === 0) {
                    container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-muted"">No hay documentos vencidos registrados.</td></tr>`;
                    return;
                }

                let html = '';
                let currentClient = null;
                let currentCR = null;
                let groupIdx = 0;
                let crIdx = 0;

                data.forEach(v => {
                    // 1. HEADER CLIENTE (Nivel 1)
                    if (v.cliente !== currentClient) {
                        currentClient = v.cliente;
                        groupIdx++;
                        currentCR = null; 
                        html += `
                            <tr class=""group-header"" onclick=""toggleGroup('v-c-${groupIdx}', this)"" style=""cursor: pointer;"">
                                <");
                // The client header shows the credit term in days next to the name and the client
                // total from the row's montoTotal.
                WriteLiteral(@"td colspan=""3"" class=""fw-800 py-3 ps-3"">
                                    <i class=""fa fa-chevron-right me-2 text-primary""></i>${escapeHtml(v.cliente)}
                                    <span class=""badge border border-primary text-primary ms-2 bg-white"" style=""font-size: 0.65rem; font-weight: 600;"">Plazo: ${v.diasCredito} días</span>
                                </td>
                                <td class=""text-end fw-800 pe-3 text-danger"">
                                    ${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(v.montoTotal)}
                                </td>
                            </tr>`;
                    }

                    // 2. SUB-HEADER CONTRA RECIBO (Nivel 2)
                    if (v.idContraRecibo !== currentCR) {
                        currentCR = v.idContraRecibo;
                        crIdx++;
                        
                        const crTotal = data.filter(x => x.cliente === currentClient && x.idContraRecibo ===");
                // The sub-header total sums monto over all rows with the same client and contra
                // recibo id, scanning the whole list each time: invoices of 1,000 and 2,500 in one
                // contra recibo give 3,500. Because currentCR is reset to null on a new client,
                // the same id under another client still starts its own sub-header.
                WriteLiteral(@" currentCR)
                                            .reduce((sum, x) => sum + x.monto, 0);

                        html += `
                            <tr class=""v-c-${groupIdx} d-none bg-light border-bottom"" onclick=""toggleGroup('v-cr-${crIdx}', this)"" style=""cursor: pointer;"">
                                <td colspan=""3"" class=""py-2 ps-5 fw-bold text-dark small"">
                                    <div class=""d-flex align-items-center gap-2"">
                                        <i class=""fa fa-caret-right text-muted me-1""></i>
                                        <span class=""badge border border-secondary text-secondary bg-white"">C.R. #${v.idContraRecibo}</span>
                                        <span class=""text-muted"" style=""font-size: 0.72rem;"">
                                            <i class=""fa fa-calendar-alt me-1""></i> Emitido: ${new Date(v.fecha).toLocaleDateString()}
                                            <span class=""mx-2"">|</span>
                    ");
                // The sub-header's issue and due dates come from the first row of each contra
                // recibo run.
                WriteLiteral(@"                        <b class=""text-danger""><i class=""fa fa-exclamation-triangle me-1""></i>Vence: ${new Date(v.fechaVencimiento).toLocaleDateString()}</b>
                                        </span>
                                    </div>
                                </td>
                                <td class=""text-end pe-3 fw-bold text-dark small"">
                                    ${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(crTotal)}
                                </td>
                            </tr>`;
                    }

                    // 3. FILA DE FACTURA (Nivel 3)
                    let repHtml = v.folioREP ? `<span class=""badge bg-info bg-opacity-10 text-info border border-info ms-2"" style=""font-size: 0.58rem; font-weight: 600;""><i class=""fa fa-receipt me-1""></i>Abono: ${escapeHtml(v.folioREP)}</span>` : """";

                    html += `
                        <tr class=""v-cr-${crIdx} d-none"">
                            <td class=""p");
                // Invoice rows sit under their contra recibo key; a missing plant shows 'Sin
                // Planta', and an abono badge appears when folioREP is set.
                WriteLiteral(@"s-5 py-2 text-muted small"" style=""padding-left: 5.8rem !important;"">
                                <div class=""d-flex align-items-center"">
                                    <i class=""fa fa-file-invoice me-2 opacity-50""></i>
                                    <span class=""fw-bold text-dark"">${escapeHtml(v.folio)}</span>
                                    ${repHtml}
                                </div>
                                <div class=""mt-1 d-flex gap-3"" style=""font-size: 0.65rem; opacity: 0.85;"">
                                    <span><i class=""fa fa-industry me-1""></i>${escapeHtml(v.planta || 'Sin Planta')}</span>
                                    <span><i class=""fa fa-calendar-day me-1""></i>Factura: ${new Date(v.fechaFactura).toLocaleDateString()}</span>
                                </div>
                            </td>
                            <td class=""text-muted small py-1"" colspan=""2"">
                                <span class=""badge bg-danger bg-opacity-10 text-danger border-0"" st");
                // renderChartPlantas draws horizontal bars (indexAxis 'y') of amount per plant and
                // stores the chart in chartPlantasInstance; that stored reference is what lets the
                // next detail opening destroy it before the canvas is used again.
                WriteLiteral(@"yle=""font-size: 0.65rem; padding: 2px 6px;"">VENCIDO</span>
                            </td>
                            <td class=""text-end fw-bold text-danger py-1 pe-3"" style=""font-size: 0.8rem;"">
                                ${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(v.monto)}
                            </td>
                        </tr>`;
                });
                
                container.innerHTML = html;





            } catch (error) {
                container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-danger"">Error al cargar datos.</td></tr>`;
            }
        }

        function renderChartPlantas(data) {
            const ctx = document.getElementById('chartPlantasModal').getContext('2d');
            chartPlantasInstance = new Chart(ctx, {
                type: 'bar', // Barra horizontal
                data: {
                    labels: data.map(p => p.planta),
                    datasets: [{
  ");
                // The value axis is hidden, so bars are compared by length only, and the legend is
                // off because there is a single dataset.
                WriteLiteral(@"                      label: 'Ventas por Planta',
                        data: data.map(p => p.monto),
                        backgroundColor: '#10b981',
                        borderRadius: 8
                    }]
                },
                options: {
                    indexAxis: 'y', // Convertir en horizontal
                    responsive: true,
                    maintainAspectRatio: false,
                    plugins: { legend: { display: false } },
                    scales: {
                        x: { display: false, grid: { display: false } },
                        y: { grid: { display: false }, ticks: { font: { size: 10 } } }
                    }
                }
            });
        }




        // Draggable Modal Logic
        function makeDraggable(modalId) {
            const modal = document.getElementById(modalId);
            const header = modal.querySelector('.modal-header');
            const dialog = modal.querySelector('.modal-dialog')");
                // Pressing on the modal header, except on a button such as close, starts a drag:
                // the dialog switches to absolute positioning at its current spot, and the
                // pointer's offset inside it is stored. Moving then places the dialog at pointer
                // minus offset, so grabbed 50 px from its left edge and moved to x = 400, the left
                // edge lands at 350.
                WriteLiteral(@";
            
            let isDragging = false;
            let offset = { x: 0, y: 0 };

            header.addEventListener('mousedown', (e) => {
                if (e.target.closest('button')) return; // No mover si clica el botón de cerrar
                isDragging = true;
                const rect = dialog.getBoundingClientRect();
                offset.x = e.clientX - rect.left;
                offset.y = e.clientY - rect.top;
                
                // Quitar centrado de Bootstrap para permitir movimiento libre
                dialog.style.margin = '0';
                dialog.style.position = 'absolute';
                dialog.style.left = rect.left + 'px';
                dialog.style.top = rect.top + 'px';
            });

            document.addEventListener('mousemove', (e) => {
                if (!isDragging) return;
                dialog.style.left = (e.clientX - offset.x) + 'px';
                dialog.style.top = (e.clientY - offset.y) + 'px';
           ");
                // mouseup anywhere ends the drag. On hidden.bs.modal the inline styles are cleared
                // so the next opening is centred again by Bootstrap. The two document listeners
                // are added once per makeDraggable call.
                WriteLiteral(@" });

            document.addEventListener('mouseup', () => {
                isDragging = false;
            });
            
            // Re-centrar cuando se oculta
            modal.addEventListener('hidden.bs.modal', () => {
                dialog.style.margin = '';
                dialog.style.position = '';
                dialog.style.left = '';
                dialog.style.top = '';
            });
        }

        async function verDetalleVencidoFacturas() {
            const modal = new bootstrap.Modal(document.getElementById('modalDetalleCliente'));
            const container = document.getElementById('listaFacturasCliente');
            const sub = document.getElementById('modalClienteSub');
            const colGrafica = document.getElementById('col-grafica-plantas');
            const colTabla = document.getElementById('col-tabla-docs');
            const thCliente = document.getElementById('th-cliente-modal');

            document.getElementById('modalClienteLabel");
                // verDetalleVencidoFacturas shows overdue invoices not assigned to a contra recibo
                // as a two-level list keyed v-f-s-N, and sets the table column to col-12.
                WriteLiteral(@"').innerText = ""Vencido Facturas Sueltas"";
            sub.innerText = ""Listado de facturas vencidas (>30 días) que no han sido asignadas a un Contra Recibo."";
            thCliente.innerText = ""CLIENTE / FACTURA"";
            
            if (chartPlantasInstance) { chartPlantasInstance.destroy(); chartPlantasInstance = null; }
            colGrafica.classList.add('d-none');
            colTabla.className = 'col-12';
            
            container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4""><i class=""fa fa-spinner fa-spin me-2""></i>Cargando detalle...</td></tr>`;
            modal.show();

            try {
                const res = await fetch(`/api/EnlaceComercialPro/inicio/vencido-facturas-detalle`);
                const data = await res.json();

                if (data.length === 0) {
                    container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-muted"">No hay facturas sueltas vencidas.</td></tr>`;
                    return;
          ");
                WriteLiteral(@"      }

                let html = '';
                let currentClient = null;
                let groupIdx = 0;

                data.forEach(v => {
                    // HEADER CLIENTE
                    if (v.cliente !== currentClient) {
                        currentClient = v.cliente;
                        groupIdx++;
                        html += `
                            <tr class=""group-header"" onclick=""toggleGroup('v-f-s-${groupIdx}', this)"" style=""cursor: pointer;"">
                                <td colspan=""3"" class=""fw-800 py-3 ps-3"">
                                    <i class=""fa fa-chevron-right me-2 text-primary""></i>${escapeHtml(v.cliente)}
                                </td>
                                <td class=""text-end fw-800 pe-3 text-danger"">
                                    ${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(v.montoTotal)}
                                </td>
                            </tr>`;
                ");
                // Invoice rows show the date and a fixed overdue badge; the client total in the
                // header again comes from montoTotal on the first row.
                WriteLiteral(@"    }

                    // FILA DE FACTURA
                    html += `
                        <tr class=""v-f-s-${groupIdx} d-none"">
                            <td class=""ps-5 py-2 text-muted small"">
                                <i class=""fa fa-file-invoice me-2 opacity-50""></i>
                                <span class=""fw-bold text-dark"">${escapeHtml(v.folio)}</span>
                            </td>
                            <td class=""text-muted small py-2"">
                                <i class=""fa fa-calendar-day me-1""></i>${new Date(v.fecha).toLocaleDateString()}
                            </td>
                            <td class=""text-muted small py-2"">
                                <span class=""badge bg-danger bg-opacity-10 text-danger border-0"" style=""font-size: 0.65rem; padding: 2px 6px;"">VENCIDO</span>
                            </td>
                            <td class=""text-end fw-bold text-danger py-2 pe-3"">
                                ${new Intl.NumberFormat('e");
                WriteLiteral(@"s-MX', {style:'currency', currency:'MXN'}).format(v.monto)}
                            </td>
                        </tr>`;
                });
                
                container.innerHTML = html;

            } catch (error) {
                container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-danger"">Error al cargar datos.</td></tr>`;
            }
        }

        async function verDetalleVigenteCR() {
            const modal = new bootstrap.Modal(document.getElementById('modalDetalleCliente'));
            const container = document.getElementById('listaFacturasCliente');
            const sub = document.getElementById('modalClienteSub');
            const colGrafica = document.getElementById('col-grafica-plantas');
            const colTabla = document.getElementById('col-tabla-docs');
            const thCliente = document.getElementById('th-cliente-modal');

            document.getElementById('modalClienteLabel').innerText = ""Contra Recibos Vigentes""");
                // verDetalleVigenteCR mirrors the overdue tree with vg- prefixed keys and success
                // colouring.
                WriteLiteral(@";
            sub.innerText = ""Listado de documentos con fecha de pago vigente (dentro de los 30 días)."";
            thCliente.innerText = ""CLIENTE / FECHA C.R."";
            
            if (chartPlantasInstance) { chartPlantasInstance.destroy(); chartPlantasInstance = null; }
            colGrafica.classList.add('d-none');
            // colTabla.className = 'col-12';
            
            container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4""><i class=""fa fa-spinner fa-spin me-2""></i>Cargando detalle...</td></tr>`;
            modal.show();

            try {
                const res = await fetch(`/api/EnlaceComercialPro/inicio/vigente-cr-detalle`);
                const data = await res.json();

                if (data.length === 0) {
                    container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-muted"">No hay documentos vigentes.</td></tr>`;
                    return;
                }

                let html = '';
                l");
                WriteLiteral(@"et currentClient = null;
                let currentCR = null;
                let groupIdx = 0;
                let crIdx = 0;

                data.forEach(v => {
                    // 1. HEADER CLIENTE
                    if (v.cliente !== currentClient) {
                        currentClient = v.cliente;
                        groupIdx++;
                        currentCR = null; 
                        html += `
                            <tr class=""group-header"" onclick=""toggleGroup('vg-c-${groupIdx}', this)"" style=""cursor: pointer;"">
                                <td colspan=""3"" class=""fw-800 py-3 ps-3"">
                                    <i class=""fa fa-chevron-right me-2 text-primary""></i>${escapeHtml(v.cliente)}
                                    <span class=""badge border border-primary text-primary ms-2 bg-white"" style=""font-size: 0.65rem; font-weight: 600;"">Plazo: ${v.diasCredito} días</span>
                                </td>
                                <td class=""text-end fw");
                // The client total is shown in green here, against red in the overdue variant.
                WriteLiteral(@"-800 pe-3 text-success"">
                                    ${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(v.montoTotal)}
                                </td>
                            </tr>`;
                    }

                    // 2. SUB-HEADER CR
                    if (v.idContraRecibo !== currentCR) {
                        currentCR = v.idContraRecibo;
                        crIdx++;
                        
                        const crTotal = data.filter(x => x.cliente === currentClient && x.idContraRecibo === currentCR)
                                            .reduce((sum, x) => sum + x.monto, 0);

                        html += `
                            <tr class=""vg-c-${groupIdx} d-none bg-light border-bottom"" onclick=""toggleGroup('vg-cr-${crIdx}', this)"" style=""cursor: pointer;"">
                                <td colspan=""3"" class=""py-2 ps-5 fw-bold text-dark small"">
                                    <div class=""d-flex align");
                // Sub-headers mark the due date with a clock icon instead of a warning triangle.
                WriteLiteral(@"-items-center gap-2"">
                                        <i class=""fa fa-caret-right text-muted me-1""></i>
                                        <span class=""badge border border-secondary text-secondary bg-white"">C.R. #${v.idContraRecibo}</span>
                                        <span class=""text-muted"" style=""font-size: 0.72rem;"">
                                            <i class=""fa fa-calendar-alt me-1""></i> Emitido: ${new Date(v.fecha).toLocaleDateString()}
                                            <span class=""mx-2"">|</span>
                                            <b class=""text-success""><i class=""fa fa-clock me-1""></i>Vence: ${new Date(v.fechaVencimiento).toLocaleDateString()}</b>
                                        </span>
                                    </div>
                                </td>
                                <td class=""text-end pe-3 fw-bold text-dark small"">
                                    ${new Intl.NumberFormat('es-MX', {style:'curren");
                // Invoice rows carry a fixed VIGENTE badge; the abono badge appears when folioREP
                // is set.
                WriteLiteral(@"cy', currency:'MXN'}).format(crTotal)}
                                </td>
                            </tr>`;
                    }

                    // 3. FACTURA
                    let repHtml = v.folioREP ? `<span class=""badge bg-info bg-opacity-10 text-info border border-info ms-2"" style=""font-size: 0.58rem; font-weight: 600;""><i class=""fa fa-receipt me-1""></i>Abono: ${escapeHtml(v.folioREP)}</span>` : """";

                    html += `
                        <tr class=""vg-cr-${crIdx} d-none"">
                            <td class=""ps-5 py-2 text-muted small"" style=""padding-left: 5.8rem !important;"">
                                <div class=""d-flex align-items-center"">
                                    <i class=""fa fa-file-invoice me-2 opacity-50""></i>
                                    <span class=""fw-bold text-dark"">${escapeHtml(v.folio)}</span>
                                    ${repHtml}
                                </div>
                                <div class=""mt-1 d-flex gap-3"" style=");
                WriteLiteral(@"""font-size: 0.65rem; opacity: 0.85;"">
                                    <span><i class=""fa fa-industry me-1""></i>${escapeHtml(v.planta || 'Sin Planta')}</span>
                                    <span><i class=""fa fa-calendar-day me-1""></i>Factura: ${new Date(v.fechaFactura).toLocaleDateString()}</span>
                                </div>
                            </td>
                            <td class=""text-muted small py-1"" colspan=""2"">
                                <span class=""badge bg-success bg-opacity-10 text-success border-0"" style=""font-size: 0.65rem; padding: 2px 6px;"">VIGENTE</span>
                            </td>
                            <td class=""text-end fw-bold text-dark py-1 pe-3"" style=""font-size: 0.8rem;"">
                                ${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(v.monto)}
                            </td>
                        </tr>`;
                });
                
                container.innerHTML = html;
");
                WriteLiteral(@"
            } catch (error) {
                container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-danger"">Error al cargar datos.</td></tr>`;
            }
        }

        async function verDetalleTotalCR() {
            const modal = new bootstrap.Modal(document.getElementById('modalDetalleCliente'));
            const container = document.getElementById('listaFacturasCliente');
            const sub = document.getElementById('modalClienteSub');
            const colGrafica = document.getElementById('col-grafica-plantas');
            const colTabla = document.getElementById('col-tabla-docs');
            const thCliente = document.getElementById('th-cliente-modal');

            document.getElementById('modalClienteLabel').innerText = ""Vigentes y Vencidos Contra Recibos"";
            sub.innerText = ""Vista consolidada de todos los documentos con Contra Recibo asignado, clasificados por su estado de vencimiento."";
            thCliente.innerText = ""CLIENTE / FECHA C.R."";");
                // verDetalleTotalCR combines both lists with v-t- keys and colours each contra
                // recibo by its estado.
                WriteLiteral(@"
            
            if (chartPlantasInstance) { chartPlantasInstance.destroy(); chartPlantasInstance = null; }
            colGrafica.classList.add('d-none');
            
            container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4""><i class=""fa fa-spinner fa-spin me-2""></i>Cargando detalle...</td></tr>`;
            modal.show();

            try {
                const res = await fetch(`/api/EnlaceComercialPro/inicio/total-cr-detalle`);
                const data = await res.json();

                if (data.length === 0) {
                    container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-muted"">No hay documentos con Contra Recibo.</td></tr>`;
                    return;
                }

                let html = '';
                let currentClient = null;
                let currentCR = null;
                let groupIdx = 0;
                let crIdx = 0;

                data.forEach(v => {
                    // 1. HEADER C");
                WriteLiteral(@"LIENTE
                    if (v.cliente !== currentClient) {
                        currentClient = v.cliente;
                        groupIdx++;
                        currentCR = null; 
                        html += `
                            <tr class=""group-header"" onclick=""toggleGroup('v-t-c-${groupIdx}', this)"" style=""cursor: pointer;"">
                                <td colspan=""3"" class=""fw-800 py-3 ps-3"">
                                    <i class=""fa fa-chevron-right me-2 text-primary""></i>${escapeHtml(v.cliente)}
                                    <span class=""badge border border-primary text-primary ms-2 bg-white"" style=""font-size: 0.65rem; font-weight: 600;"">Plazo: ${v.diasCredito} días</span>
                                </td>
                                <td class=""text-end fw-800 pe-3 text-dark"">
                                    ${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(v.montoTotal)}
                                </td>
              ");
                // A contra recibo counts as overdue only when estado equals 'Vencido' exactly,
                // case-sensitive; any other value gets the green clock. The sub-header's colour
                // comes from the first row of its run.
                WriteLiteral(@"              </tr>`;
                    }

                    // 2. SUB-HEADER CR
                    if (v.idContraRecibo !== currentCR) {
                        currentCR = v.idContraRecibo;
                        crIdx++;
                        
                        const crTotal = data.filter(x => x.cliente === currentClient && x.idContraRecibo === currentCR)
                                            .reduce((sum, x) => sum + x.monto, 0);

                        const isVencido = v.estado === 'Vencido';
                        const colorStatus = isVencido ? 'text-danger' : 'text-success';
                        const iconStatus = isVencido ? 'fa-exclamation-triangle' : 'fa-clock';

                        html += `
                            <tr class=""v-t-c-${groupIdx} d-none bg-light border-bottom"" onclick=""toggleGroup('v-t-cr-${crIdx}', this)"" style=""cursor: pointer;"">
                                <td colspan=""3"" class=""py-2 ps-5 fw-bold text-dark small"">
           ");
                WriteLiteral(@"                         <div class=""d-flex align-items-center gap-2"">
                                        <i class=""fa fa-caret-right text-muted me-1""></i>
                                        <span class=""badge border border-secondary text-secondary bg-white"">C.R. #${v.idContraRecibo}</span>
                                        <span class=""text-muted"" style=""font-size: 0.72rem;"">
                                            <i class=""fa fa-calendar-alt me-1""></i> Emitido: ${new Date(v.fecha).toLocaleDateString()}
                                            <span class=""mx-2"">|</span>
                                            <b class=""${colorStatus}""><i class=""fa ${iconStatus} me-1""></i>Vence: ${new Date(v.fechaVencimiento).toLocaleDateString()}</b>
                                        </span>
                                    </div>
                                </td>
                                <td class=""text-end pe-3 fw-bold text-dark small"">
                           ");
                // Row badges show estado upper-cased, and the amount turns red only for 'Vencido'.
                WriteLiteral(@"         ${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(crTotal)}
                                </td>
                            </tr>`;
                    }

                    // 3. FACTURA
                    let repHtml = v.folioREP ? `<span class=""badge bg-info bg-opacity-10 text-info border border-info ms-2"" style=""font-size: 0.58rem; font-weight: 600;""><i class=""fa fa-receipt me-1""></i>Abono: ${escapeHtml(v.folioREP)}</span>` : """";
                    const badgeClass = v.estado === 'Vencido' ? 'bg-danger bg-opacity-10 text-danger' : 'bg-success bg-opacity-10 text-success';

                    html += `
                        <tr class=""v-t-cr-${crIdx} d-none"">
                            <td class=""ps-5 py-2 text-muted small"" style=""padding-left: 5.8rem !important;"">
                                <div class=""d-flex align-items-center"">
                                    <i class=""fa fa-file-invoice me-2 opacity-50""></i>
                                    <span");
                WriteLiteral(@" class=""fw-bold text-dark"">${escapeHtml(v.folio)}</span>
                                    ${repHtml}
                                </div>
                                <div class=""mt-1 d-flex gap-3"" style=""font-size: 0.65rem; opacity: 0.85;"">
                                    <span><i class=""fa fa-industry me-1""></i>${escapeHtml(v.planta || 'Sin Planta')}</span>
                                    <span><i class=""fa fa-calendar-day me-1""></i>Factura: ${new Date(v.fechaFactura).toLocaleDateString()}</span>
                                </div>
                            </td>
                            <td class=""text-muted small py-1"" colspan=""2"">
                                <span class=""badge ${badgeClass} border-0"" style=""font-size: 0.65rem; padding: 2px 6px;"">${escapeHtml(v.estado.toUpperCase())}</span>
                            </td>
                            <td class=""text-end fw-bold py-1 pe-3 ${v.estado === 'Vencido' ? 'text-danger' : 'text-dark'}"" style=""font-size: 0.8rem;"">
                             ");
                // makeDraggable runs as soon as the script executes, so the modal element needs to
                // be in the page by then.
                WriteLiteral(@"   ${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(v.monto)}
                            </td>
                        </tr>`;
                });
                
                container.innerHTML = html;

            } catch (error) {
                container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-danger"">Error al cargar datos.</td></tr>`;
            }
        }


        makeDraggable('modalDetalleCliente');

        document.addEventListener('DOMContentLoaded', () => {
            // Layout is now fixed, disabling draggable tiles
            // initDashboardLayout();
            // initDraggable();
        });

        // Funciones de arrastre removidas a petición del usuario para fijar el dashboard


        async function verDetalleGastos() {
            const modal = new bootstrap.Modal(document.getElementById('modalDetalleCliente'));
            const container = document.getElementById('listaFacturasCliente');
         ");
                // verDetalleGastos lists expenses grouped by supplier; the supplier name arrives
                // in the field called cliente, so the grouping loop is the same as in the sales
                // lists.
                WriteLiteral(@"   const sub = document.getElementById('modalClienteSub');
            const colGrafica = document.getElementById('col-grafica-plantas');
            const colTabla = document.getElementById('col-tabla-docs');
            const thCliente = document.getElementById('th-cliente-modal');

            document.getElementById('modalClienteLabel').innerText = ""Gastos del Mes (Detalle)"";
            sub.innerText = ""Listado de todos los gastos capturados en el periodo."";
            
            if (chartPlantasInstance) { chartPlantasInstance.destroy(); chartPlantasInstance = null; }
            colGrafica.classList.add('d-none');
            colTabla.className = 'col-lg-12';
            thCliente.innerHTML = ""PROVEEDOR / FECHA"";
            
            container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4""><div class=""spinner-border spinner-border-sm text-primary""></div> Cargando...</td></tr>`;
            modal.show();

            try {
                const mes = document.getElemen");
                // Expenses use the month input's period, like the other period-based details.
                WriteLiteral(@"tById('periodoGlobal').value.split('-')[1];
                const anio = document.getElementById('periodoGlobal').value.split('-')[0];
                const response = await fetch(`/api/EnlaceComercialPro/inicio/gastos-periodo?mes=${mes}&anio=${anio}`);
                const data = await response.json();

                if (data.length === 0) {
                    container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-muted"">No hay gastos registrados en este periodo.</td></tr>`;
                    return;
                }

                let currentClient = """";
                let groupIdx = 0;
                let html = """";
                
                data.forEach(p => {
                    if (p.cliente !== currentClient) {
                        currentClient = p.cliente;
                        groupIdx++;
                        html += `
                            <tr class=""group-header bg-light border-top"" onclick=""toggleGroup('grp-g-${groupIdx}', this)"">");
                // Missing supplier names show 'S/P' and a missing total shows as 0.
                WriteLiteral(@"
                                <td colspan=""4"" class=""py-2"">
                                    <div class=""d-flex align-items-center justify-content-between"">
                                        <div class=""d-flex align-items-center gap-2"">
                                            <i class=""fa fa-chevron-right text-muted small me-1""></i>
                                            <i class=""fa fa-store text-warning small""></i>
                                            <span class=""fw-bold text-dark small text-uppercase"">${escapeHtml(p.cliente || 'S/P')}</span>
                                        </div>
                                        <div class=""d-flex align-items-center gap-3"">
                                            <span class=""fw-bold text-warning"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN', maximumFractionDigits:0}).format(p.montoTotal || 0)}</span>
                                            <span class=""badge bg-white text-dark border fw-bold"" style=""f");
                // Missing folios show 'S/F'; the type badge prints p.tipo through escapeHtml, and
                // dates use es-MX formatting.
                WriteLiteral(@"ont-size: 0.65rem;"">VER DETALLES</span>
                                        </div>
                                    </div>
                                </td>
                            </tr>`;
                    }

                    let dt = new Date(p.fecha);
                    html += `
                        <tr class=""group-item grp-g-${groupIdx} border-bottom d-none"">
                            <td class=""text-muted small px-4""><i class=""fa fa-caret-right me-2 text-primary""></i>${escapeHtml(p.folio || 'S/F')}</td>
                            <td class=""text-muted small"">${dt.toLocaleDateString('es-MX')}</td>
                            <td class=""fw-bold text-dark small"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(p.monto)}</td>
                            <td><span class=""badge bg-warning text-dark border fw-bold"" style=""font-size: 0.60rem;"">${escapeHtml(p.tipo)}</span></td>
                        </tr>`;
                });

                container.innerHTML");
                // Errors are logged to the console and replaced with a message row.
                WriteLiteral(@" = html;
            } catch (err) {
                console.error(err);
                container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-danger""><i class=""fa fa-exclamation-triangle me-2""></i>Error al cargar los datos</td></tr>`;
            }
        }

        async function verDetalleCompras() {
            const modal = new bootstrap.Modal(document.getElementById('modalDetalleCliente'));
            const container = document.getElementById('listaFacturasCliente');
            const sub = document.getElementById('modalClienteSub');
            const colGrafica = document.getElementById('col-grafica-plantas');
            const colTabla = document.getElementById('col-tabla-docs');
            const thCliente = document.getElementById('th-cliente-modal');

            document.getElementById('modalClienteLabel').innerText = ""Facturas de Compra (Detalle)"";
            sub.innerText = ""Listado de todas las compras ingresadas en el periodo."";
            
            i");
                // verDetalleCompras follows the expenses pattern against compras-periodo, with
                // supplier groups and info-coloured badges.
                WriteLiteral(@"f (chartPlantasInstance) { chartPlantasInstance.destroy(); chartPlantasInstance = null; }
            colGrafica.classList.add('d-none');
            colTabla.className = 'col-lg-12';
            thCliente.innerHTML = ""PROVEEDOR / FECHA"";
            
            container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4""><div class=""spinner-border spinner-border-sm text-primary""></div> Cargando...</td></tr>`;
            modal.show();

            try {
                const mes = document.getElementById('periodoGlobal').value.split('-')[1];
                const anio = document.getElementById('periodoGlobal').value.split('-')[0];
                const response = await fetch(`/api/EnlaceComercialPro/inicio/compras-periodo?mes=${mes}&anio=${anio}`);
                const data = await response.json();

                if (data.length === 0) {
                    container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-muted"">No hay compras registradas en este periodo.</td>");
                WriteLiteral(@"</tr>`;
                    return;
                }

                let currentClient = """";
                let groupIdx = 0;
                let html = """";
                
                data.forEach(p => {
                    if (p.cliente !== currentClient) {
                        currentClient = p.cliente;
                        groupIdx++;
                        html += `
                            <tr class=""group-header bg-light border-top"" onclick=""toggleGroup('grp-c-${groupIdx}', this)"">
                                <td colspan=""4"" class=""py-2"">
                                    <div class=""d-flex align-items-center justify-content-between"">
                                        <div class=""d-flex align-items-center gap-2"">
                                            <i class=""fa fa-chevron-right text-muted small me-1""></i>
                                            <i class=""fa fa-boxes text-info small""></i>
                                            <span class");
                WriteLiteral(@"=""fw-bold text-dark small text-uppercase"">${escapeHtml(p.cliente || 'S/P')}</span>
                                        </div>
                                        <div class=""d-flex align-items-center gap-3"">
                                            <span class=""fw-bold text-info"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN', maximumFractionDigits:0}).format(p.montoTotal || 0)}</span>
                                            <span class=""badge bg-white text-dark border fw-bold"" style=""font-size: 0.65rem;"">VER FACTURAS</span>
                                        </div>
                                    </div>
                                </td>
                            </tr>`;
                    }

                    let dt = new Date(p.fecha);
                    html += `
                        <tr class=""group-item grp-c-${groupIdx} border-bottom d-none"">
                            <td class=""text-muted small px-4""><i class=""fa fa-caret-right me-2 text-prim");
                WriteLiteral(@"ary""></i>${escapeHtml(p.folio || 'S/F')}</td>
                            <td class=""text-muted small"">${dt.toLocaleDateString('es-MX')}</td>
                            <td class=""fw-bold text-dark small"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(p.monto)}</td>
                            <td><span class=""badge bg-info text-dark border fw-bold"" style=""font-size: 0.60rem;"">${escapeHtml(p.tipo)}</span></td>
                        </tr>`;
                });

                container.innerHTML = html;
            } catch (err) {
                console.error(err);
                container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-danger""><i class=""fa fa-exclamation-triangle me-2""></i>Error al cargar los datos</td></tr>`;
            }
        }

        async function verDetallePagosProveedores() {
            const modal = new bootstrap.Modal(document.getElementById('modalDetalleCliente'));
            const container = document.getElementById('listaFacturasClie");
                // verDetallePagosProveedores repeats the pattern against pagos-proveedores-periodo
                // with grp-pp- keys.
                WriteLiteral(@"nte');
            const sub = document.getElementById('modalClienteSub');
            const colGrafica = document.getElementById('col-grafica-plantas');
            const colTabla = document.getElementById('col-tabla-docs');
            const thCliente = document.getElementById('th-cliente-modal');

            document.getElementById('modalClienteLabel').innerText = ""Pagos a Proveedores"";
            sub.innerText = ""Listado de todos los pagos realizados a proveedores en el periodo."";
            
            if (chartPlantasInstance) { chartPlantasInstance.destroy(); chartPlantasInstance = null; }
            colGrafica.classList.add('d-none');
            colTabla.className = 'col-lg-12';
            thCliente.innerHTML = ""PROVEEDOR / FECHA"";
            
            container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4""><div class=""spinner-border spinner-border-sm text-primary""></div> Cargando...</td></tr>`;
            modal.show();

            try {
                const");
                WriteLiteral(@" mes = document.getElementById('periodoGlobal').value.split('-')[1];
                const anio = document.getElementById('periodoGlobal').value.split('-')[0];
                const response = await fetch(`/api/EnlaceComercialPro/inicio/pagos-proveedores-periodo?mes=${mes}&anio=${anio}`);
                const data = await response.json();

                if (data.length === 0) {
                    container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-muted"">No hay pagos registrados en este periodo.</td></tr>`;
                    return;
                }

                let currentClient = """";
                let groupIdx = 0;
                let html = """";
                
                data.forEach(p => {
                    if (p.cliente !== currentClient) {
                        currentClient = p.cliente;
                        groupIdx++;
                        html += `
                            <tr class=""group-header bg-light border-top"" onclick=""toggl");
                WriteLiteral(@"eGroup('grp-pp-${groupIdx}', this)"">
                                <td colspan=""4"" class=""py-2"">
                                    <div class=""d-flex align-items-center justify-content-between"">
                                        <div class=""d-flex align-items-center gap-2"">
                                            <i class=""fa fa-chevron-right text-muted small me-1""></i>
                                            <i class=""fa fa-store text-danger small""></i>
                                            <span class=""fw-bold text-dark small text-uppercase"">${escapeHtml(p.cliente || 'S/P')}</span>
                                        </div>
                                        <div class=""d-flex align-items-center gap-3"">
                                            <span class=""fw-bold text-danger"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN', maximumFractionDigits:0}).format(p.montoTotal || 0)}</span>
                                            <span class=""badge bg-white ");
                // Rows show folio, date, amount and the payment type badge in danger styling.
                WriteLiteral(@"text-dark border fw-bold"" style=""font-size: 0.65rem;"">VER DETALLES</span>
                                        </div>
                                    </div>
                                </td>
                            </tr>`;
                    }

                    let dt = new Date(p.fecha);
                    html += `
                        <tr class=""group-item grp-pp-${groupIdx} border-bottom d-none"">
                            <td class=""text-muted small px-4""><i class=""fa fa-caret-right me-2 text-primary""></i>${escapeHtml(p.folio || 'S/F')}</td>
                            <td class=""text-muted small"">${dt.toLocaleDateString('es-MX')}</td>
                            <td class=""fw-bold text-dark small"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(p.monto)}</td>
                            <td><span class=""badge bg-danger text-dark border fw-bold"" style=""font-size: 0.60rem;"">${escapeHtml(p.tipo)}</span></td>
                        </tr>`;
                });

 ");
                // verDetalleXmlIngresos groups received income XML by issuer, read from cliente,
                // with grp-xi- keys; a missing issuer shows 'S/E'.
                WriteLiteral(@"               container.innerHTML = html;
            } catch (err) {
                console.error(err);
                container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-danger""><i class=""fa fa-exclamation-triangle me-2""></i>Error al cargar los datos</td></tr>`;
            }
        }
        async function verDetalleXmlIngresos() {
            const modal = new bootstrap.Modal(document.getElementById('modalDetalleCliente'));
            const container = document.getElementById('listaFacturasCliente');
            const sub = document.getElementById('modalClienteSub');
            const colGrafica = document.getElementById('col-grafica-plantas');
            const colTabla = document.getElementById('col-tabla-docs');
            const thCliente = document.getElementById('th-cliente-modal');

            document.getElementById('modalClienteLabel').innerText = ""Detalle XML: Ingresos"";
            sub.innerText = ""Listado de todos los XML de tipo Ingreso recibidos por e");
                WriteLiteral(@"l SAT."";
            
            if (chartPlantasInstance) { chartPlantasInstance.destroy(); chartPlantasInstance = null; }
            colGrafica.classList.add('d-none');
            colTabla.className = 'col-lg-12';
            thCliente.innerHTML = ""EMISOR / FECHA"";
            
            container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4""><div class=""spinner-border spinner-border-sm text-primary""></div> Cargando...</td></tr>`;
            modal.show();

            try {
                const mes = document.getElementById('periodoGlobal').value.split('-')[1];
                const anio = document.getElementById('periodoGlobal').value.split('-')[0];
                const response = await fetch(`/api/EnlaceComercialPro/inicio/xml-ingresos-periodo?mes=${mes}&anio=${anio}`);
                const data = await response.json();

                if (data.length === 0) {
                    container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-muted"">No hay XM");
                WriteLiteral(@"L de ingresos registrados.</td></tr>`;
                    return;
                }

                let currentClient = """";
                let groupIdx = 0;
                let html = """";
                
                data.forEach(p => {
                    if (p.cliente !== currentClient) {
                        currentClient = p.cliente;
                        groupIdx++;
                        html += `
                            <tr class=""group-header bg-light border-top"" onclick=""toggleGroup('grp-xi-${groupIdx}', this)"">
                                <td colspan=""4"" class=""py-2"">
                                    <div class=""d-flex align-items-center justify-content-between"">
                                        <div class=""d-flex align-items-center gap-2"">
                                            <i class=""fa fa-chevron-right text-muted small me-1""></i>
                                            <i class=""fa fa-file-invoice text-primary small""></i>
             ");
                WriteLiteral(@"                               <span class=""fw-bold text-dark small text-uppercase"">${escapeHtml(p.cliente || 'S/E')}</span>
                                        </div>
                                        <div class=""d-flex align-items-center gap-3"">
                                            <span class=""fw-bold text-primary"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN', maximumFractionDigits:0}).format(p.montoTotal || 0)}</span>
                                            <span class=""badge bg-white text-dark border fw-bold"" style=""font-size: 0.65rem;"">VER DETALLES</span>
                                        </div>
                                    </div>
                                </td>
                            </tr>`;
                    }

                    let dt = new Date(p.fecha);
                    html += `
                        <tr class=""group-item grp-xi-${groupIdx} border-bottom d-none"">
                            <td class=""text-muted small px");
                // Unlike the expense lists, this catch shows the message without logging to the
                // console.
                WriteLiteral(@"-4""><i class=""fa fa-caret-right me-2 text-primary""></i>${escapeHtml(p.folio || 'S/F')}</td>
                            <td class=""text-muted small"">${dt.toLocaleDateString('es-MX')}</td>
                            <td class=""fw-bold text-dark small"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(p.monto)}</td>
                            <td><span class=""badge bg-primary text-white border fw-bold"" style=""font-size: 0.60rem;"">${escapeHtml(p.tipo)}</span></td>
                        </tr>`;
                });

                container.innerHTML = html;
            } catch (err) {
                container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-danger""><i class=""fa fa-exclamation-triangle me-2""></i>Error al cargar los datos</td></tr>`;
            }
        }

        async function verDetalleXmlPagos() {
            const modal = new bootstrap.Modal(document.getElementById('modalDetalleCliente'));
            const container = document.getElementById('listaFactura");
                // verDetalleXmlPagos does the same for received payment XML with grp-xp- keys.
                WriteLiteral(@"sCliente');
            const sub = document.getElementById('modalClienteSub');
            const colGrafica = document.getElementById('col-grafica-plantas');
            const colTabla = document.getElementById('col-tabla-docs');
            const thCliente = document.getElementById('th-cliente-modal');

            document.getElementById('modalClienteLabel').innerText = ""Detalle XML: Pagos"";
            sub.innerText = ""Listado de todos los comprobantes de Pago (REP) recibidos por el SAT."";
            
            if (chartPlantasInstance) { chartPlantasInstance.destroy(); chartPlantasInstance = null; }
            colGrafica.classList.add('d-none');
            colTabla.className = 'col-lg-12';
            thCliente.innerHTML = ""EMISOR / FECHA"";
            
            container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4""><div class=""spinner-border spinner-border-sm text-primary""></div> Cargando...</td></tr>`;
            modal.show();

            try {
                c");
                WriteLiteral(@"onst mes = document.getElementById('periodoGlobal').value.split('-')[1];
                const anio = document.getElementById('periodoGlobal').value.split('-')[0];
                const response = await fetch(`/api/EnlaceComercialPro/inicio/xml-pagos-periodo?mes=${mes}&anio=${anio}`);
                const data = await response.json();

                if (data.length === 0) {
                    container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-muted"">No hay XML de pagos registrados.</td></tr>`;
                    return;
                }

                let currentClient = """";
                let groupIdx = 0;
                let html = """";
                
                data.forEach(p => {
                    if (p.cliente !== currentClient) {
                        currentClient = p.cliente;
                        groupIdx++;
                        html += `
                            <tr class=""group-header bg-light border-top"" onclick=""toggleGroup('grp-x");
                WriteLiteral(@"p-${groupIdx}', this)"">
                                <td colspan=""4"" class=""py-2"">
                                    <div class=""d-flex align-items-center justify-content-between"">
                                        <div class=""d-flex align-items-center gap-2"">
                                            <i class=""fa fa-chevron-right text-muted small me-1""></i>
                                            <i class=""fa fa-receipt text-secondary small""></i>
                                            <span class=""fw-bold text-dark small text-uppercase"">${escapeHtml(p.cliente || 'S/E')}</span>
                                        </div>
                                        <div class=""d-flex align-items-center gap-3"">
                                            <span class=""fw-bold text-secondary"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN', maximumFractionDigits:0}).format(p.montoTotal || 0)}</span>
                                            <span class=""badge bg-white text-");
                WriteLiteral(@"dark border fw-bold"" style=""font-size: 0.65rem;"">VER DETALLES</span>
                                        </div>
                                    </div>
                                </td>
                            </tr>`;
                    }

                    let dt = new Date(p.fecha);
                    html += `
                        <tr class=""group-item grp-xp-${groupIdx} border-bottom d-none"">
                            <td class=""text-muted small px-4""><i class=""fa fa-caret-right me-2 text-secondary""></i>${escapeHtml(p.folio || 'S/F')}</td>
                            <td class=""text-muted small"">${dt.toLocaleDateString('es-MX')}</td>
                            <td class=""fw-bold text-dark small"">${new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(p.monto)}</td>
                            <td><span class=""badge bg-secondary text-white border fw-bold"" style=""font-size: 0.60rem;"">${escapeHtml(p.tipo)}</span></td>
                        </tr>`;
                });

");
                // toggleVentasNetas swaps the sales card between gross and net: it reads the
                // matching data attributes for month and year, parses them with parseFloat, where
                // unparsable text gives 0, and formats as MXN with exactly two decimals.
                WriteLiteral(@"                container.innerHTML = html;
            } catch (err) {
                container.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4 text-danger""><i class=""fa fa-exclamation-triangle me-2""></i>Error al cargar los datos</td></tr>`;
            }
        }
        function toggleVentasNetas(cb) {
            const card = document.getElementById('cardVentasMain');
            const isNetas = cb.checked;
            
            const lblValue = document.getElementById('lblVentasValue');
            const lblTitle = document.getElementById('lblVentasTitle');
            const lblAnio = document.getElementById('lblVentasAnio');
            const bar = document.getElementById('kpiBarVentas');
            const iconBg = document.getElementById('kpiIconVentas');
            const iconInner = document.getElementById('kpiIconInnerVentas');
            
            const valMes = parseFloat(card.getAttribute(isNetas ? 'data-netas-mes' : 'data-brutas-mes')) || 0;
            const v");
                // Net mode recolours the bar, icon and value with the indigo variable; gross mode
                // restores the accent colours used by the markup.
                WriteLiteral(@"alAnio = parseFloat(card.getAttribute(isNetas ? 'data-netas-anio' : 'data-brutas-anio')) || 0;
            
            const fmt = new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN', minimumFractionDigits:2, maximumFractionDigits:2});
            
            lblValue.innerText = fmt.format(valMes);
            lblAnio.innerText = fmt.format(valAnio);
            lblTitle.innerText = isNetas ? ""Ventas Netas"" : ""Ventas del Mes"";
            
            if(isNetas) {
                bar.style.background = 'var(--bs-indigo)';
                iconBg.style.background = '#e0e7ff';
                iconInner.style.color = 'var(--bs-indigo)';
                lblValue.className = 'kpi-value text-indigo';
            } else {
                bar.style.background = 'var(--p-accent)';
                iconBg.style.background = 'var(--p-accent-lt)';
                iconInner.style.color = 'var(--p-accent)';
                lblValue.className = 'kpi-value text-dark';
            }
         ");
                // The goal percentage is recomputed from the figure now shown, with the same bands
                // as the server: net sales of 68,000 against a 100,000 goal give 68%, bg-warning.
                // It runs only with a positive goal and when the goal label exists, since the
                // server omits that block otherwise.
                WriteLiteral(@"   
            const meta = parseFloat(card.getAttribute('data-meta')) || 0;
            if(meta > 0 && document.getElementById('lblVentasPct')) {
                const pct = (valMes / meta) * 100;
                let colorClass = pct >= 100 ? ""bg-success"" : (pct >= 75 ? ""bg-primary"" : (pct >= 40 ? ""bg-warning"" : ""bg-danger""));
                let textClass = pct >= 100 ? ""text-success"" : (pct >= 75 ? ""text-primary"" : (pct >= 40 ? ""text-warning"" : ""text-danger""));
                
                document.getElementById('lblVentasPct').innerText = pct.toFixed(0) + ""%"";
                document.getElementById('lblVentasPct').className = ""small fw-bolder "" + textClass;
                
                let pbar = document.getElementById('barVentasPct');
                pbar.style.width = (pct > 100 ? 100 : pct) + ""%"";
                pbar.setAttribute('aria-valuenow', pct);
                pbar.className = ""progress-bar "" + colorClass;
            }
        }
    </script>
");
            }
            );
        }
        #pragma warning restore 1998
#nullable restore
#line 1361 "c:\EnlaceSuite.Shared\JenkinsRelease\_publish\win-x64\Jenkins.0\EnlaceComercialPro\Views\EnlaceComercialPro\Index.cshtml"
       
    /// <summary>
    /// Builds the recommendation block as HTML: up to three findings from fixed thresholds, or a
    /// single 'balanced' message when none applies, joined with divider rows.
    /// </summary>
    public string GetRecomendacionInteligente(EnlaceComercialPro.Models.DashboardMetrics m)
    {
        var recs = new List<string>();
        
        // The year-over-year check needs a prior-year figure to divide by; with zero it is skipped
        // and no growth message is added.
        if (m.VentasMesAnteriorAnio > 0)
        {
            // Percentage change, e.g. 85,000 now against 100,000 a year earlier gives -15.
            decimal servValue = (m.VentasMes - m.VentasMesAnteriorAnio) * 100 / m.VentasMesAnteriorAnio;
            // Only changes beyond ±10 produce a message: -15 adds the drop notice showing 15
            // (Math.Abs removes the sign), +12 adds the growth notice, and anything from -10 to
            // +10 inclusive adds nothing.
            if (servValue < -10)
                recs.Add($"<div class='d-flex align-items-center gap-3'><div class='rounded-circle bg-danger bg-opacity-10 p-2 text-danger'><i class='fa fa-chart-line small'></i></div><div><b class='text-dark'>Caída en Facturación:</b> Estás {Math.Abs(servValue):F0}% por debajo del año anterior.</div></div>");
            else if (servValue > 10)
                recs.Add($"<div class='d-flex align-items-center gap-3'><div class='rounded-circle bg-success bg-opacity-10 p-2 text-success'><i class='fa fa-rocket small'></i></div><div><b class='text-dark'>Crecimiento Sólido:</b> Facturación subió {servValue:F0}% vs año pasado.</div></div>");
        }

        // Collections below 70% of sales add the liquidity warning: 60,000 collected of 100,000
        // sold is 0.6 and qualifies. VentasMes > 0 is tested first and && short-circuits, so the
        // division never sees zero.
        if (m.VentasMes > 0 && (m.CobranzaMes / m.VentasMes) < 0.7m)
        {
             recs.Add($"<div class='d-flex align-items-center gap-3'><div class='rounded-circle bg-warning bg-opacity-10 p-2 text-warning'><i class='fa fa-hand-holding-usd small'></i></div><div><b class='text-dark'>Brecha de Liquidez:</b> Cobranza baja respecto a ventas. Priorizar Contra Recibos.</div></div>");
        }

        // Overdue invoices without a contra recibo add a notice once they exceed 1,000; exactly
        // 1,000 does not.
        if (m.SaldoVencidoFacturas > 1000)
        {
             recs.Add($"<div class='d-flex align-items-center gap-3'><div class='rounded-circle bg-danger bg-opacity-10 p-2 text-danger'><i class='fa fa-file-contract small'></i></div><div><b class='text-dark'>Atención Documental:</b> Hay facturas vencidas sin Contra Recibo assigned.</div></div>");
        }

        // With no finding, a single success line is added, so the panel is never empty.
        if (!recs.Any())
            recs.Add("<div class='d-flex align-items-center gap-3 text-success'><i class='fa fa-check-circle'></i><div>Operación Equilibrada.</div></div>");

        // Join places the divider only between items: one item gives no divider, three give two.
        return string.Join("<div class='my-3 border-bottom border-light opacity-50'></div>", recs);
    }

#line default
#line hidden
#nullable disable
        /// <summary>
        /// These properties are filled by the Razor runtime's property injection when the page is
        /// activated; Html is the helper behind the Html.Raw calls in the body and script.
        /// </summary>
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
