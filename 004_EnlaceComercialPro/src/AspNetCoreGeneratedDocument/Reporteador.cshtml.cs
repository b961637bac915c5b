/*
 * Renders a purchases dashboard for one year-month period: the server works out the period, writes
 * it into the header month picker and into two inline scripts, and leaves every figure to be
 * loaded by the browser. On load, one script fetches the period's purchase KPIs into three cards.
 * Clicking any card opens a modal that fetches per-supplier totals and builds a table showing each
 * supplier's share. Changing the period reloads the same page with anio and mes query parameters,
 * and the last choice is kept in localStorage so that a visit without parameters returns to it.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_ADD_Reporteador), @"mvc.1.0.view", @"/Views/ADD/Reporteador.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using global::System;
    using global::System.Collections.Generic;
    using global::System.Linq;
    using global::System.Threading.Tasks;
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;
    using EnlaceComercialPro;
    using EnlaceComercialPro.Models;

    // The identifier ties this page class to its view path, so the view engine can find it when
    // the ADD Reporteador view is requested.
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/ADD/Reporteador.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable restore
    internal sealed class Views_ADD_Reporteador : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    #nullable disable
    {
        #pragma warning disable 1998
        /// <summary>
        /// Writes the whole page synchronously through WriteLiteral, Write and DefineSection;
        /// nothing is awaited, which is why warning 1998 is turned off around this method.
        /// </summary>
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            // The body written below goes into the shared layout, and the named sections defined
            // here appear wherever that layout renders them.
            Layout = "~/Views/Shared/_Layout.cshtml";

    // ViewData entries set here are shared with the layout rendered for this page, so the title
    // and active-menu key reach it without any model.
    ViewData["Title"] = "Dashboard Reporteador (ADD)"; 
    ViewData["MenuActivo"] = "ReporteadorADD";

    // When ViewBag carries no selected month or year, the server's current month and year are
    // used; the values must unbox to int for these casts to work.
    int mesBrow = (int)(ViewBag.MesSeleccionado ?? DateTime.Now.Month);
    int anioBrow = (int)(ViewBag.AnioSeleccionado ?? DateTime.Now.Year);
    // D2 pads the month to two digits, so month 3 of year Y becomes "Y-03". That yyyy-MM shape is
    // what the month input expects and what the scripts split on "-".
    string periodoSettled = $"{anioBrow}-{mesBrow:D2}";

            WriteLiteral("\n");
            // Page-specific CSS for the filter pill, KPI grid and cards, and the spinner shown
            // while data loads; the CSS variables declared in :root are used by .main-content and
            // the filter box.
            DefineSection("Styles", async() => {
                WriteLiteral(@"
    <style>
        :root {
            --p-bg: #f8fafc;
            --p-card: #ffffff;
            --p-border: #e2e8f0;
            --p-text: #1e293b;
            --p-text-muted: #64748b;
        }

        .main-content {
            background-color: var(--p-bg) !important;
            padding: 2rem !important;
            color: var(--p-text);
        }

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
 ");
                // The hover rule turns the round arrow buttons amber. kpi-row uses auto-fit with a
                // 240px minimum, so the three cards wrap to fewer columns on narrow screens.
                WriteLiteral(@"       .btn-icon-sm:hover {
            background: #f59e0b;
            color: white !important;
            transform: scale(1.1);
        }

        .kpi-row {
            display: grid;
            grid-template-columns: repeat(auto-fit, minmax(240px, 1fr));
            gap: 1.5rem;
            margin-bottom: 2rem;
        }
        .kpi-card { 
            background: white; 
            padding: 1.5rem; 
            border-radius: 16px; 
            box-shadow: 0 2px 10px rgba(0,0,0,0.02);
            border: 1px solid #f1f5f9;
            display: flex;
            align-items: center;
            gap: 1.25rem;
            cursor: pointer;
            transition: all 0.2s ease;
        }
        .kpi-card:hover {
            transform: translateY(-4px);
            box-shadow: 0 10px 25px rgba(0,0,0,0.06);
            border-color: #f59e0b;
        }
        .kpi-icon {
            width: 44px; height: 44px;
            border-radius: 10px;
            display: flex; align-items: center; justify-content: center;
            font-size: 1.25rem; margin-bottom: 1rem;
        }
        .kpi-label { font-size: 0.75rem; font-weight: 700; color: var(--p-text-muted); text-transform: uppercase; letter-spacing: 0.5px; margin-bottom: 0.5rem; }
        .kpi-value { font-size: 1.75rem; font-weight: 800; }
        .kpi-sub { font-size: 0.75rem; color: var(--p-text-muted); margin-top: 0.5rem; }

        .loading-spinner {
            border: 3px solid rgba(0,0,0,0.1);
            border-left-color: #f59e0b;
            border-radius: 50%;
            width: 24px;
            height: 24px;
            animation: spin 1s linear infinite;
        }
        ");
                // The spin keyframes drive every .loading-spinner, including the small inline ones
                // placed inside the KPI values until the fetch replaces them.
                WriteLiteral("@keyframes spin { 0% { transform: rotate(0deg); } 100% { transform: rotate(360deg); } }\n    </style>\n");
            }
            );
            WriteLiteral("\n");
            // Header controls for the period: previous month, jump to the current month, a month
            // picker, and next month, each calling the script functions defined in the Scripts
            // section.
            DefineSection("HeaderActions", async() => {
                WriteLiteral(@"
    <div class=""filter-box shadow-sm border-0 py-1 px-2 d-flex align-items-center gap-1"" style=""background: rgba(255,255,255,0.9); border-radius: 30px;"">
        <button class=""btn btn-icon-sm hover-scale me-1"" onclick=""cambiarMes(-1)"" title=""Mes Anterior"">
            <i class=""fa fa-chevron-left text-warning opacity-75 small""></i>
        </button>
        <button class=""btn btn-icon-sm hover-scale me-2"" onclick=""irMesActual()"" title=""Ir a Hoy/Mes Actual"">
            <i class=""fa fa-home text-warning opacity-75 small""></i>
        </button>
        
        <div class=""d-flex align-items-center gap-1 ps-2 border-start"">
            <span class=""small fw-bold text-muted text-uppercase"" style=""font-size: 0.6rem; letter-spacing: 0.5px;""><i class=""fa fa-calendar-alt me-1""></i> Periodo:</span>
            <input type=""month"" id=""periodoGlobal"" class=""form-control form-control-sm border-0 fw-bold bg-transparent p-0 shadow-none text-warning"" 
                   style=""width: 110px; font-size: 0.95rem; cursor: p");
                WriteLiteral("ointer;\"");
                // The picker's value attribute is filled with periodoSettled, so it opens on the
                // period the server resolved rather than being left empty.
                BeginWriteAttribute("value", "\n                   value=\"", 4250, "\"", 4292, 1);
                WriteAttributeValue("", 4277, periodoSettled, 4277, 15, false);
                EndWriteAttribute();
                // onchange hands the picked yyyy-MM string to cambiarPeriodo; clearing the picker
                // produces an empty string, which that function ignores.
                WriteLiteral(@" onchange=""cambiarPeriodo(this.value)"" />
        </div>

        <button class=""btn btn-icon-sm hover-scale ms-1"" onclick=""cambiarMes(1)"" title=""Mes Siguiente"">
            <i class=""fa fa-chevron-right text-warning opacity-75 small""></i>
        </button>
    </div>
");
            }
            );
            // Static body: an intro line, a header row spanning the full grid with a link to the
            // ADD explorer, and the first KPI card. Each card's value starts as a spinner and its
            // id is targeted by cargarKpisCompras.
            WriteLiteral(@"
<p class=""text-muted small mb-4"">Métricas avanzadas y estadísticas provenientes directamente de tu Almacén Digital de Documentos.</p>

<div class=""kpi-row"" style=""margin-bottom: 2rem;"">
    <!-- Header -->
    <div style=""grid-column: 1 / -1; display: flex; align-items: center; justify-content: space-between; margin-bottom: 0.5rem;"">
        <h6 class=""fw-800 mb-0 text-muted small text-uppercase"" style=""letter-spacing: 1px;"">
            <i class=""fa fa-cart-shopping me-1 text-warning""></i> Compras (Almacén Digital)
        </h6>
        <a href=""/api/ADD/dashboard"" class=""btn btn-sm btn-outline-warning px-3"" style=""font-size: .7rem; border-radius: 20px;"">
            <i class=""fa fa-external-link me-1""></i> Ir al Explorador ADD
        </a>
    </div>
    
    <!-- Compras del Mes -->
    <div class=""kpi-card"" onclick=""verDetalleComprasADD()"" style=""cursor: pointer; border-left: 4px solid #f59e0b;"">
        <div class=""kpi-icon bg-warning bg-opacity-10 text-warning""><i class=""fa fa-file-invoice""></i></div>
");
            // kpi-compras-mes receives the month's total, and kpi-compras-anio receives the year's
            // total as its sub-line.
            WriteLiteral(@"        <div class=""kpi-content"">
            <div class=""kpi-label"">Compras del Mes</div>
            <div class=""kpi-value"" id=""kpi-compras-mes"" style=""color: #d97706;"">
                <div class=""loading-spinner"" style=""width:18px;height:18px;border-width:2px;border-top-color:#f59e0b;""></div>
            </div>
            <div class=""kpi-sub"" id=""kpi-compras-anio"">Año: cargando...</div>
        </div>
    </div>

    <!-- Total Facturas Recibidas -->
    <div class=""kpi-card"" onclick=""verDetalleComprasADD()"" style=""cursor: pointer; border-left: 4px solid #ea580c;"">
        <div class=""kpi-icon"" style=""background: rgba(234,88,12,.1); color: #ea580c;""><i class=""fa fa-file-lines""></i></div>
        <div class=""kpi-content"">
            <div class=""kpi-label"">Facturas Recibidas</div>
            <div class=""kpi-value"" id=""kpi-compras-facturas"" style=""color: #ea580c;"">
                <div class=""loading-spinner"" style=""width:18px;height:18px;border-width:2px;border-top-color:#ea580c;""></div>
            </di");
            // kpi-compras-proveedores receives the supplier count. All three cards share the same
            // onclick, so any of them opens the same detail modal.
            WriteLiteral(@"v>
            <div class=""kpi-sub"">Este mes</div>
        </div>
    </div>

    <!-- Proveedores Activos -->
    <div class=""kpi-card"" onclick=""verDetalleComprasADD()"" style=""cursor: pointer; border-left: 4px solid #7c3aed;"">
        <div class=""kpi-icon bg-purple bg-opacity-10"" style=""background: rgba(124,58,237,.1); color: #7c3aed;""><i class=""fa fa-users""></i></div>
        <div class=""kpi-content"">
            <div class=""kpi-label"">Proveedores Activos</div>
            <div class=""kpi-value"" id=""kpi-compras-proveedores"" style=""color: #7c3aed;"">
                <div class=""loading-spinner"" style=""width:18px;height:18px;border-width:2px;border-top-color:#7c3aed;""></div>
            </div>
            <div class=""kpi-sub"">Con facturación este mes</div>
        </div>
    </div>
</div>

<!-- MODAL: Detalle Compras por Proveedor -->
<div class=""modal fade"" id=""modalComprasADD"" tabindex=""-1"">
    <div class=""modal-dialog modal-xl modal-dialog-scrollable"">
        <div class=""modal-content"" style=""border-radiu");
            // The modal body compras-add-body and footer span compras-add-total start with a
            // spinner and an empty text; verDetalleComprasADD overwrites both on every opening.
            WriteLiteral(@"s: 16px; border: none;"">
            <div class=""modal-header"" style=""background: linear-gradient(135deg, #f59e0b 0%, #ea580c 100%); color:#fff; border-radius: 16px 16px 0 0;"">
                <h5 class=""modal-title fw-800""><i class=""fa fa-cart-shopping me-2""></i>Compras del Mes — Por Proveedor</h5>
                <button type=""button"" class=""btn-close btn-close-white"" data-bs-dismiss=""modal""></button>
            </div>
            <div class=""modal-body"" id=""compras-add-body"" style=""max-height: 650px; overflow-y: auto;"">
                <div class=""text-center py-5""><div class=""loading-spinner""></div></div>
            </div>
            <div class=""modal-footer justify-content-between"">
                <span class=""small text-muted fw-bold"" id=""compras-add-total""></span>
                <button type=""button"" class=""btn btn-sm btn-secondary"" data-bs-dismiss=""modal"">Cerrar</button>
            </div>
        </div>
    </div>
</div>

");
            // In cambiarMes, new Date rolls month overflow into the year, so January with delta -1
            // gives month index -1, which becomes December of the previous year, and December with
            // +1 becomes January of the next year. irMesActual uses the browser's clock, which may
            // differ from the server's fallback period.
            DefineSection("Scripts", async() => {
                // escaparHtml turns & < > and both quote marks into numeric entities, so "<"
                // becomes "&#60;". Every API text placed through innerHTML passes through it.
                // cambiarPeriodo stores the period before navigating so a later visit without
                // parameters can restore it. It ignores the empty value of a cleared input.
                WriteLiteral(@"
    <script>
        function escaparHtml(v) {
            return String(v).replace(/[&<>\x22\x27]/g, c => '&#' + c.charCodeAt(0) + ';');
        }

        function cambiarPeriodo(val) {
            if (!val) return;
            localStorage.setItem('dashboard_reporteador_periodo', val);
            const parts = val.split('-');
            window.location.href = `/api/ADD/reporteador?anio=${parts[0]}&mes=${parts[1]}`;
        }

        function cambiarMes(delta) {
            const input = document.getElementById('periodoGlobal');
            if (!input.value) return;
            const [anio, mes] = input.value.split('-').map(Number);
            const date = new Date(anio, (mes - 1) + delta, 1);
            const newVal = `${date.getFullYear()}-${String(date.getMonth() + 1).padStart(2, '0')}`;
            cambiarPeriodo(newVal);
        }

        function irMesActual() {
            const today = new Date();
            const newVal = `${today.getFullYear()}-${String(today.getMonth() + 1).padStart(2, '0')}`;
            cambiarPeriodo(newVal);
        }

        (function() {
            const params = new URLSearchParams(window.locatio");
                // The redirect only runs when mes or anio is missing from the URL. Every
                // navigation it or cambiarPeriodo makes carries both parameters, so the reloaded
                // page does not redirect again.
                WriteLiteral(@"n.search);
            if (!params.has('mes') || !params.has('anio')) {
                const saved = localStorage.getItem('dashboard_reporteador_periodo');
                if (saved) {
                    const [anio, mes] = saved.split('-');
                    window.location.href = `/api/ADD/reporteador?anio=${anio}&mes=${mes}`;
                }
            }
        })();

        // ── Cargar KPIs de Compras del ADD ──
        (async function cargarKpisCompras() {
            try {
                const periodo = '");
   // The server writes periodoSettled into a JavaScript string literal, so the script loads
   // exactly the period shown in the picker, not one read back from the URL or storage.
   Write(periodoSettled);
                // parseInt drops the leading zero, so "03" is sent as mes=3. fmt turns null,
                // undefined or 0 into 0 and shows MXN currency with no decimals; totals and
                // supplier count fall back to 0 when the response lacks them.
                WriteLiteral(@"'.split('-');
                const anio = periodo[0], mes = periodo[1];
                const res = await fetch(`/api/ADD/kpis-compras?mes=${parseInt(mes)}&anio=${parseInt(anio)}`);
                const d = await res.json();
                
                const fmt = (v) => parseFloat(v || 0).toLocaleString('es-MX', { style: 'currency', currency: 'MXN', minimumFractionDigits: 0 });
                
                document.getElementById('kpi-compras-mes').innerText = fmt(d.comprasMes);
                document.getElementById('kpi-compras-anio').innerHTML = `<span class=""fw-bold text-dark"">Año: ${fmt(d.comprasAnio)}</span>`;
                document.getElementById('kpi-compras-facturas').innerText = (d.totalFacturas || 0).toLocaleString();
                document.getElementById('kpi-compras-proveedores').innerText = (d.proveedores || 0).toLocaleString();
                
                if (!d.dbFound) {
                    document.getElementById('kpi-compras-mes').innerHTML = '<span class=""text-muted s");
                // When the response reports dbFound false, the month value is replaced by a notice
                // while the other cards keep the zeros already written. A failed fetch or JSON
                // parse lands in catch and marks only the month card.
                WriteLiteral(@"mall"">Sin conexión ADD</span>';
                }
            } catch(e) {
                document.getElementById('kpi-compras-mes').innerHTML = '<span class=""text-muted small"">Error</span>';
                console.warn('Error KPIs compras:', e);
            }
        })();

        // ── Modal Detalle Compras por Proveedor ──
        async function verDetalleComprasADD() {
            const modal = new bootstrap.Modal(document.getElementById('modalComprasADD'));
            const body = document.getElementById('compras-add-body');
            body.innerHTML = '<div class=""text-center py-5""><div class=""loading-spinner""></div> Cargando detalle de compras...</div>';
            modal.show();

            try {
                const periodo = '");
   // The detail modal reuses the same server-written period as the KPI cards. It is shown with a
   // spinner before the fetch starts, so the user gets feedback while waiting.
   Write(periodoSettled);
                // A response without data, or with an empty array, shows the empty-period message
                // and clears the footer total. The amounts here are formatted with two decimals,
                // unlike the whole-peso KPI cards.
                WriteLiteral(@"'.split('-');
                const anio = periodo[0], mes = periodo[1];
                const res = await fetch(`/api/ADD/detalle-compras-proveedor?mes=${parseInt(mes)}&anio=${parseInt(anio)}`);
                const result = await res.json();
                const data = result.data || [];

                if (!data.length) {
                    body.innerHTML = '<div class=""text-center text-muted py-5""><i class=""fa fa-inbox fa-3x mb-3 d-block opacity-25""></i>Sin compras registradas en este periodo.</div>';
                    document.getElementById('compras-add-total').innerText = '';
                    return;
                }

                const fmt = (v) => parseFloat(v || 0).toLocaleString('es-MX', { style: 'currency', currency: 'MXN', minimumFractionDigits: 2 });
                const totalGeneral = data.reduce((s, p) => s + parseFloat(p.MontoTotal || 0), 0);

                let html = `<table class=""table table-sm table-hover align-middle mb-0"">
                    <thead class=""sticky-top"" st");
                // totalGeneral sums MontoTotal across all rows before the table is built, because
                // each row's share needs the grand total first.
                WriteLiteral(@"yle=""z-index:10;"">
                        <tr style=""background:#fef3c7;"">
                            <th style=""font-size:.7rem; text-transform:uppercase; letter-spacing:.5px; color:#92400e; padding:12px;"">#</th>
                            <th style=""font-size:.7rem; text-transform:uppercase; letter-spacing:.5px; color:#92400e;"">Proveedor</th>
                            <th style=""font-size:.7rem; text-transform:uppercase; letter-spacing:.5px; color:#92400e;"">RFC</th>
                            <th class=""text-center"" style=""font-size:.7rem; text-transform:uppercase; letter-spacing:.5px; color:#92400e;"">Facturas</th>
                            <th class=""text-end"" style=""font-size:.7rem; text-transform:uppercase; letter-spacing:.5px; color:#92400e;"">Subtotal</th>
                            <th class=""text-end"" style=""font-size:.7rem; text-transform:uppercase; letter-spacing:.5px; color:#92400e;"">IVA</th>
                            <th class=""text-end"" style=""font-size:.7rem; text-transform:uppercase;");
                // Each share is MontoTotal / totalGeneral × 100; for totals of 300 and 100, the
                // shares are 75% and 25%. The guard on totalGeneral > 0 keeps an all-zero result
                // at 0% instead of dividing by zero. Text fields go through escaparHtml, and
                // amounts go through fmt.
                WriteLiteral(@" letter-spacing:.5px; color:#92400e;"">Total</th>
                            <th style=""font-size:.7rem; text-transform:uppercase; letter-spacing:.5px; color:#92400e;"">% Part.</th>
                        </tr>
                    </thead>
                    <tbody>`;

                data.forEach((p, i) => {
                    const pct = totalGeneral > 0 ? (parseFloat(p.MontoTotal || 0) / totalGeneral * 100) : 0;
                    html += `<tr>
                        <td class=""text-muted fw-bold small"">${i + 1}</td>
                        <td class=""fw-bold"" style=""font-size:.85rem;"">${escaparHtml(p.NombreEmisor || 'Sin nombre')}</td>
                        <td class=""font-monospace text-muted"" style=""font-size:.75rem;"">${escaparHtml(p.RfcEmisor || '')}</td>
                        <td class=""text-center""><span class=""badge bg-warning bg-opacity-15 text-dark fw-800"">${escaparHtml(p.CantFacturas)}</span></td>
                        <td class=""text-end"" style=""font-size:.85rem;"">${fmt(p.Subtotal)}</td>
                        <td class=""t");
                // The bar width uses the share rounded to a whole percent, while the label shows
                // one decimal, so 33.333 is drawn at 33% and labelled 33.3%.
                WriteLiteral(@"ext-end text-muted"" style=""font-size:.85rem;"">${fmt(p.IVA)}</td>
                        <td class=""text-end fw-800"" style=""font-size:.9rem; color:#d97706;"">${fmt(p.MontoTotal)}</td>
                        <td>
                            <div class=""d-flex align-items-center gap-1"">
                                <div style=""flex:1; height:6px; background:#f1f5f9; border-radius:3px; overflow:hidden;"">
                                    <div style=""width:${pct.toFixed(0)}%; height:100%; background: linear-gradient(90deg, #f59e0b, #ea580c); border-radius:3px;""></div>
                                </div>
                                <span class=""fw-800 text-muted"" style=""font-size:.65rem; min-width:35px;"">${pct.toFixed(1)}%</span>
                            </div>
                        </td>
                    </tr>`;
                });

                html += '</tbody></table>';
                body.innerHTML = html;
                document.getElementById('compras-add-total').innerText = `${data");
                // The footer counts the rows returned, not the invoices. Errors from the fetch or
                // the JSON parse are shown inside the modal with their message escaped.
                WriteLiteral(".length} proveedores · Total: ${fmt(totalGeneral)}`;\n            } catch(e) {\n                body.innerHTML = `<div class=\"alert alert-danger\">${escaparHtml(e.message)}</div>`;\n            }\n        }\n    </script>\n");
            }
            );
        }
        #pragma warning restore 1998
        /// <summary>
        /// Properties marked RazorInject are filled from dependency injection when the page is
        /// activated, before ExecuteAsync runs.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        /// <summary>
        /// Url is the page's IUrlHelper; the links and fetch paths in this page are written as
        /// literal strings instead.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        /// <summary>
        /// Component is the helper for invoking view components from the view.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        /// <summary>
        /// Json is the helper for serializing values to JSON inside the view.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        /// <summary>
        /// Html is typed on dynamic to match the page's RazorPage&lt;dynamic&gt; base, which has no
        /// strongly typed model.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
