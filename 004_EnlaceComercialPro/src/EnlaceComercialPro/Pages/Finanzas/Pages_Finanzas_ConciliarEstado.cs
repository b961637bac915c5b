/*
 * Renders the bank reconciliation Razor page. It sets page metadata and the layout, registers
 * header, style and script sections, and writes the two-panel markup in which bank deposits are
 * matched with received REP payment receipts. All matching happens in the browser script. That
 * script loads both lists for the chosen month from the conciliacion-datos endpoint and keeps the
 * loaded rows and the current one-bank, one-REP selection in shared variables. It posts single
 * matches to conciliacion-aplicar and batches of exact unique-amount pairs to conciliacion-masiva.
 * After any successful post it clears the selection and reloads the month, so the tables show the
 * reconciled flags returned by the server.
 */
#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(EnlaceComercialPro.Pages.Finanzas.Pages_Finanzas_ConciliarEstado), @"mvc.1.0.razor-page", @"/Pages/Finanzas/ConciliarEstado.cshtml")]

namespace EnlaceComercialPro.Pages.Finanzas
{
    #line default
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    #nullable restore
    // The Identifier metadata carries the same .cshtml path as the assembly-level registration
    // above, and that path is how the page is found at runtime. Keep the two paths in step if the
    // view moves.
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Pages/Finanzas/ConciliarEstado.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable disable
    internal sealed class Pages_Finanzas_ConciliarEstado : global::Microsoft.AspNetCore.Mvc.RazorPages.Page
    {
        /// <summary>
        /// The properties marked with RazorInject are filled from dependency injection before
        /// ExecuteAsync runs. Their private setters mean page code only reads them.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; }
        /// <summary>
        /// Html is typed to ConciliarEstadoModel, so its expression-based helpers resolve members
        /// of that model. The markup below uses no helpers and only writes literals.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<ConciliarEstadoModel> Html { get; private set; }
        /// <summary>
        /// Casts the context's view data to the generic dictionary for this model. It yields null
        /// when PageContext is null, and the cast throws if the dictionary carries a different
        /// model type.
        /// </summary>
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.ViewDataDictionary<ConciliarEstadoModel> ViewData => (global::Microsoft.AspNetCore.Mvc.ViewFeatures.ViewDataDictionary<ConciliarEstadoModel>)PageContext?.ViewData;
        /// <summary>
        /// Model reads through ViewData with no null check, so it is only usable once PageContext
        /// has been assigned.
        /// </summary>
        public ConciliarEstadoModel Model => ViewData.Model;
        /// <summary>
        /// The body runs top to bottom. ViewData and Layout are set first, each DefineSection call
        /// only registers a delegate that runs when the layout renders that section, and the plain
        /// WriteLiteral calls form the page body in order.
        /// </summary>
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line (6,2)-(7,56) "Pages/Finanzas/ConciliarEstado.cshtml"

    // These entries are shared through ViewData with the layout chosen below. Title is the usual
    // page-title key, while MenuActivo and Subtitle are plain strings read by whatever code looks
    // up those keys.
    ViewData["Title"]      = "Conciliación Bancaria";
    ViewData["MenuActivo"] = "ConciliarEstado";
    ViewData["Subtitle"]   = "Sincroniza ingresos bancarios con comprobantes REP recibidos.";
    
    // Setting Layout wraps this body and its sections in the _Layout view, found by the view
    // engine's normal name lookup.
    Layout = "_Layout";

#line default
#line hidden
#nullable disable

            // Only a line break between blocks; it has no effect on the layout.
            WriteLiteral("\r\n");
            // Both header links have a javascript:void(0) href, so clicking does nothing by
            // itself. The target path is carried only in data-url, next to the btn-seguridad
            // class.
            DefineSection("HeaderActions", async() => {
                WriteLiteral(@"
    <div class=""d-flex gap-2 align-items-center"">
        <a href=""javascript:void(0)"" data-url=""/Finanzas/SubirEstado"" class=""btn btn-outline-light btn-sm fw-bold d-flex align-items-center gap-1 rounded-2 border border-light border-opacity-25 btn-seguridad"">
            <i class=""bi bi-cloud-arrow-up""></i> Importar
        </a>
        <a href=""javascript:void(0)"" data-url=""/Finanzas/ConsultarEstado"" class=""btn btn-outline-light btn-sm fw-bold d-flex align-items-center gap-1 rounded-2 border border-light border-opacity-25 btn-seguridad"">
            <i class=""bi bi-clock-history""></i> Historial
        </a>
    </div>
");
            }
            );
            // Whitespace literal between section registrations.
            WriteLiteral("\r\n");
            // Several classes here are driven by the script. Selected rows take row-banco-sel or
            // row-rep-sel. Reconciled rows take row-conciliado, whose pointer-events none stops
            // clicks before the script's own conciliado check. The sel-badge and diff-box elements
            // start hidden and are shown by the selection code, and diff-ok or diff-bad colours
            // the difference. Below 1200px the panels stack and the action island stops being
            // sticky.
            DefineSection("Styles", async() => {
                WriteLiteral(@"
    <style>
        .control-bar {
            background: white; border-radius: 8px; padding: 4px 10px;
            border: 1px solid #e2e8f0; box-shadow: 0 2px 6px rgba(0,0,0,0.03);
            display: flex; align-items: center; justify-content: space-between; flex-wrap: wrap; gap: 6px; margin-bottom: 8px;
        }
        .date-input { border: 1px solid #e2e8f0; border-radius: 6px; padding: 2px 8px; font-size: 0.78rem; font-weight: 600; background: #f8fafc; }
        .date-input:focus { background: white; border-color: #10b981; outline: none; }
        .kpi-mini { background: #f8fafc; border-radius: 6px; padding: 3px 10px; display: flex; align-items: center; gap: 6px; border: 1px solid #f1f5f9; }
        .kpi-mini-label { font-size: 0.62rem; font-weight: 700; color: #64748b; text-transform: uppercase; }
        .match-container { display: flex; gap: 8px; align-items: flex-start; }
        .side-panel {
            flex: 1; background: white; border-radius: 8px;
            box-shadow: 0 2px 8px rgba(0,0,0,0.04); border: 1px solid #e2e8f0;
            overflow: hidden; display: flex; flex-direction: column;
        }
        .panel-header { padding: 6px 10px; display: flex; justify-content: space-between; align-items: center; }
        .header-banco { background: #2c3e50; color: white; }
        .header-rep { background: #2c3e50; color: white; }
        .panel-search { border: none; border-radius: 4px; padding: 2px 8px; font-size: 0.72rem; width: 140px; background: rgba(255,255,255,0.9); }
        .panel-search:focus { width: 180px; outline: none; background: white; }
        .table-scroll { max-height: calc(100vh - 200px); overflow-y: auto; scrollbar-width: thin; }
        .t-match { font-size: 0.78rem; margin-bottom: 0; }
        .t-match thead th { position: sticky; top: 0; background: #f1f5f9; color: #64748b; font-weight: 700; text-transform: uppercase; font-size: 0.65rem; border-bottom: 2px solid #e2e8f0; padding: 4px 8px; z-index: 10; }
        .t-match tbody td { padding: 4px 8px; vertical-align: middle; border-bottom: 1px solid #f1f5f9; }
        .row-hover { cursor: pointer; transition: background 0.1s; }
        .row-hover:hover { background: #dbeafe !important; }
        .row-banco-sel { background: #eff6ff !important; border-left: 3px solid #3b82f6; }
        .row-rep-sel   { background: #ecfdf5 !important; border-left: 3px solid #10b981; }
        .row-conciliado { opacity: 0.4; pointer-events: none; filter: grayscale(1); }
        .action-island {
            width: 220px; flex-shrink: 0; background: white; border-radius: 8px;
            box-shadow: 0 2px 10px rgba(0,0,0,0.06); border: 1px solid #e2e8f0;
            padding: 10px; position: sticky; top: 8px; display: flex; flex-direction: column; align-items: center;
        }
        .sel-badge {
            width: 100%; border-radius: 6px; padding: 6px 8px; margin-bottom: 6px;
            text-align: left; display: none; font-size: 0.75rem;
        }
        .sel-banco { background: rgba(59,130,246,0.08); border: 1px solid rgba(59,130,246,0.2); }
        .sel-rep   { background: rgba(16,185,129,0.08); border: 1px solid rgba(16,185,129,0.2); }
        .diff-box { background: #f8fafc; border-radius: 8px; padding: 8px; width: 100%; text-align: center; margin-bottom: 8px; border: 1px dashed #cbd5e1; display: none; }
        .diff-valor { font-size: 1.2rem; font-weight: 800; }
        .diff-ok { color: #10b981; } .diff-bad { color: #ef4444; }
        .btn-conciliar {
            background: linear-gradient(135deg, #10b981, #059669); color: white;
            border: none; border-radius: 6px; padding: 6px 0; font-weight: 700; font-size: 0.78rem;
            width: 100%; text-transform: uppercase; letter-spacing: 0.5px; margin-bottom: 6px;
        }
        .btn-conciliar:hover:not(:disabled) { box-shadow: 0 4px 12px rgba(16,185,129,0.3); color: white; }
        .btn-conciliar:disabled { background: #cbd5e1; cursor: not-allowed; opacity: 0.7; }
        .pill-conc { background: #d1fae5; color: #059669; font-size: 0.62rem; padding: 2px 6px; border-radius: 50px; font-weight: 700; }
        .pill-pend { background: #fef3c7; color: #d97706; font-size: 0.62rem; padding: 2px 6px; border-radius: 50px; font-weight: 700; }
        @media (max-width: 1200px) {
            .match-container { flex-direction: column; }
            .action-island { width: 100%; position: static; flex-direction: row; flex-wrap: wrap; gap: 6px; }
        }
    </style>
");
            }
            );
            // The month input periodoGlobal starts empty. On DOMContentLoaded, irMesActual fills
            // it with the current year-month and loads data. cambiarMes relies on Date rolling
            // months over: January with delta -1 becomes new Date(year, -1, 1), which is December
            // of the year before. cargarDatos builds the range from day 01 to new Date(anio, mes,
            // 0), the last day of that month because the 1-based month used as a 0-based index
            // with day 0 steps back one day. For February of a leap year that gives 29. The KPI
            // spans show 0 until the first load.
            WriteLiteral(@"
<div class=""container-fluid py-1 px-3"">

    <div class=""control-bar"">
        <div class=""d-flex align-items-center gap-1"">
            <button class=""btn btn-sm btn-light py-0 px-1"" onclick=""cambiarMes(-1)"" title=""Anterior"" style=""font-size:0.72rem;""><i class=""bi bi-chevron-left""></i></button>
            <button class=""btn btn-sm btn-light py-0 px-1"" onclick=""irMesActual()"" title=""Hoy"" style=""font-size:0.72rem;""><i class=""bi bi-calendar2-day""></i></button>
            <input type=""month"" id=""periodoGlobal"" class=""date-input text-primary fw-bold"" style=""width:140px; cursor:pointer; text-align:center;"" onchange=""cambiarPeriodo(this.value)"" />
            <button class=""btn btn-sm btn-light py-0 px-1"" onclick=""cambiarMes(1)"" title=""Siguiente"" style=""font-size:0.72rem;""><i class=""bi bi-chevron-right""></i></button>
            <button class=""btn btn-primary btn-sm py-0 px-2 fw-bold ms-2"" style=""font-size:0.72rem;"" onclick=""cargarDatos()""><i class=""bi bi-arrow-clockwise me-1""></i>Actualizar</button>
        </div>
        <div class=""d-flex gap-2"">
            <div class=""kpi-mini"">
                <span class=""kpi-mini-label"">BANCO SIN CONCILIAR</span>
                <span class=""fw-bold text-danger"" style=""font-size:0.85rem;"" id=""kpiSinConc"">0</span>
            </div>
            <div class=""kpi-mini"">
                <span class=""kpi-mini-label"">REPS SIN CONCILIAR</span>
                <span class=""fw-bold text-warning"" style=""font-size:0.85rem;"" id=""kpiRepsSin"">0</span>
            </div>
            <div class=""kpi-mini"" style=""background:#ecfdf5;"">
                <span class=""kpi-mini-label text-success"">CONCILIADOS (RANGO)</span>
       ");
            // Consecutive WriteLiteral calls append to one output, so a tag split across calls
            // renders whole. kpiConc counts only bank movements flagged as reconciled, not REPs.
            // The bank filter box runs filtrarPanel, which hides every row of that tbody whose
            // lowercased text lacks the query, so an empty query shows all rows. The loading row
            // stays until renderBanco replaces the tbody.
            WriteLiteral(@"         <span class=""fw-bold text-success"" style=""font-size:0.85rem;"" id=""kpiConc"">0</span>
            </div>
        </div>
    </div>

    <div class=""match-container"">

        <div class=""side-panel"">
            <div class=""panel-header header-banco"">
                <span class=""fw-bold"" style=""font-size:0.78rem;""><i class=""bi bi-bank2 me-1""></i>Ingresos del Banco</span>
                <input type=""text"" id=""filtroBanco"" class=""panel-search"" placeholder=""Filtrar..."" oninput=""filtrarPanel('banco')"" />
            </div>
            <div class=""table-scroll"">
                <table class=""table table-hover t-match mb-0"" id=""tablaBanco"">
                    <thead>
                        <tr>
                            <th class=""ps-4"">Fecha & Ref</th>
                            <th>Concepto / Origen</th>
                            <th class=""text-end"">Abono</th>
                            <th class=""text-center pe-3"">Estado</th>
                        </tr>
                    </thead>
                    <tbody id=""tbodyBanco"">
                        <tr><td colspan=""4"" class=""text-center py-");
            // In the match zone, each click on a pending row stores it in selBanco or selRep and
            // calls actualizarDiff. The button stays disabled until both sides are set. The
            // absolute difference is green when at most 1 and red otherwise: bank 1000.00 against
            // REP 999.50 gives 0.50 in green, while 1002.00 gives 2.00 in red, and the button is
            // still enabled. aplicarConciliacion then demands a note when the difference exceeds
            // 1. Limpiar resets both selections, the badges and the notes.
            WriteLiteral(@"5 text-muted""><i class=""bi bi-arrow-repeat fs-2 d-block mb-3 align-middle spinner-border border-0""></i> Cargando ingresos...</td></tr>
                    </tbody>
                </table>
            </div>
        </div>

        <div class=""action-island"">
            <div class=""mb-2 text-center w-100"">
                <i class=""bi bi-arrow-left-right text-success"" style=""font-size:1.5rem;""></i>
                <h6 class=""fw-bold text-dark mt-1 mb-0"" style=""font-size:0.78rem;"">Zona de Match</h6>
                <p class=""text-muted mb-0"" style=""font-size:0.65rem;"">Selecciona 1 banco y 1 REP</p>
            </div>

            <div id=""selBancoInfo"" class=""sel-badge sel-banco"">
                <div class=""d-flex justify-content-between mb-1"">
                    <span class=""fw-bold text-primary"" style=""font-size:0.68rem;""><i class=""bi bi-bank2 me-1""></i>Banco</span>
                    <i class=""bi bi-check-circle-fill text-primary"" style=""font-size:0.7rem;""></i>
                </div>
                <div id=""selBancoDetalle"" class=""fw-bold text-dark"" style=""font-size: 0.75rem;""></div>
            </div>

            <div id=""selRepInfo"" class=""sel-badge sel-rep"">
                <div class=""d-flex justify-content-between mb-1"">
                    <span class=""fw-bold text-success"" style=""font-size:0.68rem;""><i class=""bi bi-receipt me-1""></i>REP</span>
                    <i class=""bi bi-check-circle-fill text-success"" style=""font-size:0.7rem;""></i>
                </div>
                <div id=""selRepDetalle"" class=""fw-bold text-dark"" style=""font-size: 0.75rem;""></div>
            </div>

            <div id=""diffPanel"" class=""diff-box"">
                <div class=""small fw-bold text-muted text-uppercase letter-spacing-1"">Diferencia Detectada</div>
                <div id=""diffValor"" class=""diff-valor diff-bad"">$0.00</div>
            </div>

            <textarea id=""txtNotas"" class=""form-control mb-2 w-100 rounded-2"" style=""font-size:0.72rem; border:1px solid #e2e8f0; background:#f8fafc;"" rows=""1"" placeholder=""Notas (Opcional)""></textarea>

            <button class=""btn-conciliar"" id=""btnConciliar"" onclick=""aplicarConciliacion()"" disabled>
                <i class=""bi bi-lightning-charge-fill me-1""></i> EJECUTAR MATCH
            </button>

            <button class=""btn btn-light btn-sm w-100 fw-bold text-secondary mb-2"" style=""font-size:0.72rem;"" onclick=""limpiarSeleccion()"">Limpiar</button>
            <hr class=""w-100 my-1"" style=""border-color:#e2e8f0;"" />
            <div class=""w-100 text-center"">
                <div class=""fw-bold text-muted mb-1"" style=""font-size:0.65rem;""><i class=""bi bi-robot me-1""></i>Conciliación Automática</div>
                <button class=""btn btn-primary btn-sm w-100 fw-bold"" style=""font-size:0.72rem;"" onclick=""ejecutarAutoMatchMasivo()"">
                    <i class=""bi bi-lightning-charge-fill me-1""></i>AutoMatch Masivo
                </button>
            </div>
        </div>

        <div class=""side-panel"">
            <div class=""panel-header header-rep"">
                <span class=""fw-bold"" style=""font-size:0.78rem;""><i class=""bi bi-receipt-cutoff me-1""></i>Comprobantes REP Recibidos</span>
                <input type=""text"" id=""filtroRep"" class=""panel-search"" placeholder=""Filtrar..."" oninput=""filtrarPanel('rep')"" />
            </div>
            <div class=""table-scroll"">
                <table class=""table table-hover t-match mb-0"" id=""tablaReps"">
                    <thead>
                        <tr>
                            <th class=""ps-4"">Fecha REP</th>
                ");
            // renderReps gives each row the id r-{idPago}, which seleccionarRep uses to highlight
            // it. A negative idPago switches the origin badge from Web to the alternate grey
            // badge. Only the first 8 characters of the UUID are shown. Bank rows use
            // b-{idMovBanco}. In both tables a row counts as reconciled when conciliado is 1, "1"
            // or true. Text fields pass through escHtml, which replaces the characters &, <, >,
            // double quote and apostrophe with entities.
            WriteLiteral(@"            <th>Cliente / Folio ERP</th>
                            <th class=""text-end"">Monto Total</th>
                            <th class=""text-center pe-3"">Estado</th>
                        </tr>
                    </thead>
                    <tbody id=""tbodyReps"">
                        <tr><td colspan=""4"" class=""text-center py-5 text-muted""><i class=""bi bi-arrow-repeat fs-2 d-block mb-3 align-middle spinner-border border-0""></i> Cargando REPs...</td></tr>
                    </tbody>
                </table>
            </div>
        </div>

    </div>
</div>

");
            // In AutoMatch, amounts are keyed by toFixed(2) and counted on both sides. A pair is
            // only proposed when its amount occurs exactly once among pending bank rows and once
            // among pending REPs. For example, bank 500 and 750 against REPs 500 and 900 yields
            // one pair at 500, while two bank rows of 500 yield none for that amount. Pairs are
            // sent with diferencia 0 after confirmation. Manual matches post the absolute
            // difference, and on any error the button is re-enabled. A successful post clears the
            // selection and reloads the month.
            DefineSection("Scripts", async() => {
                WriteLiteral(@"
<script>
let dataBanco = [], dataReps = [];
let selBanco = null, selRep = null;

// ── Funciones de Navegación de Mes ─────────────────────────────────────────
function cambiarPeriodo(val) {
    if (!val) return;
    cargarDatos();
}

function cambiarMes(delta) {
    const input = document.getElementById('periodoGlobal');
    if (!input.value) return;
    const [anio, mes] = input.value.split('-').map(Number);
    const date = new Date(anio, (mes - 1) + delta, 1);
    const newVal = `${date.getFullYear()}-${String(date.getMonth() + 1).padStart(2, '0')}`;
    input.value = newVal;
    cargarDatos();
}

function irMesActual() {
    const today = new Date();
    const newVal = `${today.getFullYear()}-${String(today.getMonth() + 1).padStart(2, '0')}`;
    document.getElementById('periodoGlobal').value = newVal;
    cargarDatos();
}

// ── Inicialización ────────────────────────────────────────────────────────
window.addEventListener('DOMContentLoaded', () => {
    irMesActual();
});

async function cargarDatos() {
    const val = document.getElementById('periodoGlobal').value;
    if (!val) return;
    
    // Obtener primer y ultimo dia del mes
    const [anio, mes] = val.split('-');
    const ini = `${anio}-${mes}-01`;
    const dtFinal = new Date(anio, mes, 0); 
    const fin = `${anio}-${mes}-${String(dtFinal.getDate()).padStart(2,'0')}`;

    try {
        limpiarSeleccion();
        const res = await fetch(`/api/EnlaceComercialPro/conciliacion-datos?inicio=${ini}&fin=${fin}`);
        if (!res.ok) throw new Error(await res.text());
        const data = await res.json();
        dataBanco = data.abonos || [];
        dataReps  = data.reps  || [];
        renderBanco(dataBanco);
        renderReps(dataReps);
        actualizarKPIs();
    } catch (e) {
        document.getElementById('tbodyBanco').innerHTML =
            `<tr><td colspan=""4"" class=""text-danger text-center py-4""><i class=""bi bi-exclamation-circle fs-3 d-block mb-2""></i> Error: ${escHtml(e.message)}</td></tr>`;
    }
}

function escHtml(v) {
    return String(v ?? '').replace(/[&<>""']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '""': '&quot;', ""'"": '&#39;' }[c]));
}


function renderBanco(lista) {
    const tb = document.getElementById('tbodyBanco');
    if (!lista.length) { tb.innerHTML = '<tr><td colspan=""4"" class=""text-center py-5 text-muted""><i class=""bi bi-inbox fs-3 d-block mb-2 opacity-50""></i>No hay ingresos bancarios capturados en este período.</td></tr>'; return; }
    tb.innerHTML = lista.map(r => {
        const conc = r.conciliado == 1 || r.conciliado === true;
        const badgeHtml = conc
            ? `<span class=""pill-conc""><i class=""bi bi-check-lg""></i> Conciliado</span>`
            : `<span class=""pill-pend""><i class=""bi bi-hourglass-split""></i> Pendiente</span>`;
        return `<tr class=""row-hover ${conc ? 'row-conciliado' : ''}"" id=""b-${r.idMovBanco}""
                    onclick=""seleccionarBanco(${r.idMovBanco})"" ${conc ? 'title=""Ya conciliado""' : ''}>
            <td class=""ps-4 text-nowrap"">
                <div class=""fw-bold text-dark small"">${fmtFecha(r.fecha)}</div>
                <div class=""text-primary small"" style=""font-size:0.75rem;"">${escHtml(r.referencia||'SIN REF.')}</div>
            </td>
            <td>
                <div class=""fw-bold text-dark"" style=""font-size:0.82rem;"">${escHtml(r.concepto||'-')}</div>
                ${r.ordenante ? `<div class=""text-muted text-truncate"" style=""max-width:180px; font-size:0.75rem;""><i class=""bi bi-person me-1""></i>${escHtml(r.ordenante)}</div>` : ''}
            </td>
            <td class=""text-end fw-bold text-success fs-6"">$${fmtNum(r.monto)}</td>
            <td class=""text-center pe-3"">${badgeHtml} ${conc ? `<div class=""text-muted mt-1"" style=""font-size:.65rem;"">${escHtml(r.folioFinanciero||'')}</div>` : ''}</td>
        </tr>`;
    }).join('');
}

function renderReps(lista) {
    const tb = document.getElementById('tbodyReps');
    if (!lista.length) { tb.innerHTML = '<tr><td colspan=""4"" class=""text-center py-5 text-muted""><i class=""bi bi-inbox fs-3 d-block mb-2 opacity-50""></i>No hay REPs subidos por clientes en este período.</td></tr>'; return; }
    tb.innerHTML = lista.map(r => {
        const conc = r.conciliado == 1 || r.conciliado === true;
        const badgeHtml = conc
            ? `<span class=""pill-conc""><i class=""bi bi-check-lg""></i> Conciliado</span>`
            : `<span class=""pill-pend""><i class=""bi bi-hourglass-split""></i> Pendiente</span>`;
        const isBritevex = r.idPago < 0;
        const origenBadge = isBritevex 
            ? `<span class=""badge bg-secondary opacity-75 fw-normal mt-1"" style=""font-size:0.6rem;""><i class=""bi bi-building me-1""></i>BriteVex</span>`
            : `<span class=""badge bg-primary opacity-75 fw-normal mt-1"" style=""font-size:0.6rem;""><i class=""bi bi-globe me-1""></i>Web</span>`;
            
        return `<tr class=""row-hover ${conc ? 'row-conciliado' : ''}"" id=""r-${r.idPago}""
                    onclick=""seleccionarRep(${r.idPago})"" ${conc ? 'title=""Ya conciliado""' : ''}>
            <td class=""ps-4 text-nowrap fw-bold text-dark small"">${fmtFecha(r.fecha)}</td>
            <td>
                <div class=""fw-bold text-dark text-truncate"" style=""max-width:200px; font-size:0.82rem;"" title=""${escHtml(r.cliente)}"">${escHtml(r.cliente||'Distribuidor')}</div>
                <div class=""d-flex align-items-center gap-1"">
                    <div class=""text-success small"" style=""font-size:0.75rem;""><i class=""bi bi-file-earmark-check me-1""></i>${escHtml(r.folio||'S/F')}</div>
                    ${origenBadge}
                </div>
                ${r.uuid ? `<div class=""text-muted small"" style=""font-size:0.65rem;"">UUID: ${escHtml(String(r.uuid).substring(0,8))}...</div>` : ''}
            </td>
            <td class=""text-end fw-bold text-success fs-6"">$${fmtNum(r.monto)}</td>
            <td class=""text-center pe-3"">${badgeHtml}</td>
        </tr>`;
    }).join('');
}

function seleccionarBanco(id) {
    const row = dataBanco.find(r => r.idMovBanco == id);
    if (!row || row.conciliado == 1 || row.conciliado === true) return;
    document.querySelectorAll('.row-banco-sel').forEach(el => el.classList.remove('row-banco-sel'));
    document.getElementById(`b-${id}`)?.classList.add('row-banco-sel');
    selBanco = row;
    document.getElementById('selBancoInfo').style.display = 'block';
    document.getElementById('selBancoDetalle').innerHTML = `${fmtFecha(row.fecha)} <br/> <span class=""fs-5 text-primary mt-1 d-block"">$${fmtNum(row.monto)}</span> <span class=""text-muted small fw-normal"">${escHtml(row.referencia||'')}</span>`;
    actualizarDiff();
}

function seleccionarRep(id) {
    const row = dataReps.find(r => r.idPago == id);
    if (!row || row.conciliado == 1 || row.conciliado === true) return;
    document.querySelectorAll('.row-rep-sel').forEach(el => el.classList.remove('row-rep-sel'));
    document.getElementById(`r-${id}`)?.classList.add('row-rep-sel');
    selRep = row;
    document.getElementById('selRepInfo').style.display = 'block';
    document.getElementById('selRepDetalle').innerHTML = `${escHtml(row.cliente||'')} <br/> <span class=""fs-5 text-success mt-1 d-block"">$${fmtNum(row.monto)}</span> <span class=""text-muted small fw-normal"">${escHtml(row.folio||'')}</span>`;
    actualizarDiff();
}

function actualizarDiff() {
    if (!selBanco || !selRep) { 
        document.getElementById('diffPanel').style.display='none'; 
        document.getElementById('btnConciliar').disabled=true; 
        return; 
    }
    const diff = Math.abs(parseFloat(selBanco.monto||0) - parseFloat(selRep.monto||0));
    document.getElementById('diffPanel').style.display = 'block';
    const diffEl = document.getElementById('diffValor');
    diffEl.textContent = `$${fmtNum(diff)}`;
    
    // Si la diferencia es <= 1 peso, es aceptable, de lo contrario alerta roja.
    if (diff <= 1) {
        diffEl.className = 'diff-valor diff-ok';
    } else {
        diffEl.className = 'diff-valor diff-bad';
    }
    document.getElementById('btnConciliar').disabled = false;
}

function limpiarSeleccion() {
    selBanco = null; selRep = null;
    document.querySelectorAll('.row-banco-sel,.row-rep-sel').forEach(el => el.classList.remove('row-banco-sel','row-rep-sel'));
    ['selBancoInfo','selRepInfo','diffPanel'].forEach(id => document.getElementById(id).style.display='none');
    document.getElementById('btnConciliar').disabled = true;
    document.getElementById('txtNotas').value = '';
}

async function aplicarConciliacion() {
    if (!selBanco || !selRep) return;
    const notas = document.getElementById('txtNotas').value;
    const diff  = Math.abs(parseFloat(selBanco.monto||0) - parseFloat(selRep.monto||0));
    
    if (diff > 1 && !notas) {
        Swal.fire({icon: 'warning', title: 'Justificación requerida', text:'La diferencia supera $1.00 peso. Por favor agrega una nota justificando el desfase.'});
        document.getElementById('txtNotas').focus();
        return;
    }

    try {
        document.getElementById('btnConciliar').disabled = true;
        document.getElementById('btnConciliar').innerHTML = '<span class=""spinner-border spinner-border-sm me-2"" role=""status"" aria-hidden=""true""></span> PROCESANDO...';
        
        const res = await fetch('/api/EnlaceComercialPro/conciliacion-aplicar', {
            method: 'POST',
            headers: { 'Content-Type': 'application/json' },
            body: JSON.stringify({
                idMovBanco:      selBanco.idMovBanco,
                idPagoRecibido:  selRep.idPago,
                folioFinanciero: selRep.folio,
                diferencia:      diff,
                notas
            })
        });
        const data = await res.json();
        if (!res.ok) throw new Error(data.error || 'Error al conciliar');
        
        limpiarSeleccion();
        await cargarDatos();
        
        Swal.fire({ icon:'success', title:'¡Match Exitoso!', text:'Ingreso y REP conciliados y aplicados.', timer:2500, showConfirmButton:false });
        document.getElementById('btnConciliar').innerHTML = '<i class=""bi bi-lightning-charge-fill me-1""></i> EJECUTAR MATCH';
    } catch (e) {
        document.getElementById('btnConciliar').disabled = false;
        document.getElementById('btnConciliar').innerHTML = '<i class=""bi bi-lightning-charge-fill me-1""></i> EJECUTAR MATCH';
        Swal.fire({ icon:'error', title:'Error', text: e.message });
    }
}

// AutoMatch Masivo: Busca coincidencias exactas (1 a 1) por el mismo monto ($0.00 dif)
async function ejecutarAutoMatchMasivo() {
    const pendBanco = dataBanco.filter(r => !(r.conciliado == 1 || r.conciliado === true));
    let pendReps    = dataReps.filter(r  => !(r.conciliado == 1 || r.conciliado === true));
    
    // Contar ocurrencias de montos para evitar cruzar montos ""gemelos"" ambiguos
    const montoBancoCounts = {}; pendBanco.forEach(b => { const m = parseFloat(b.monto||0).toFixed(2); montoBancoCounts[m] = (montoBancoCounts[m]||0)+1; });
    const montoRepsCounts  = {}; pendReps.forEach(r  => { const m = parseFloat(r.monto||0).toFixed(2); montoRepsCounts[m] = (montoRepsCounts[m]||0)+1; });
    
    const matchesToSend = [];
    
    pendBanco.forEach(b => {
        const montoB = parseFloat(b.monto||0).toFixed(2);
        // Solo auto-conciliamos si el monto es único en ambos lados (1 a 1 exacto)
        if (montoBancoCounts[montoB] === 1 && montoRepsCounts[montoB] === 1) {
            const indexRep = pendReps.findIndex(r => parseFloat(r.monto||0).toFixed(2) === montoB);
            if (indexRep !== -1) {
                const r = pendReps[indexRep];
                matchesToSend.push({
                    idMovBanco: b.idMovBanco,
                    idPagoRecibido: r.idPago,
                    folioFinanciero: r.folio,
                    diferencia: 0,
                    notas: ""AutoMatch Masivo (Monto Exacto Único)""
                });
                // Remover el REP para no volver a usarlo
                pendReps.splice(indexRep, 1);
            }
        }
    });

    if (matchesToSend.length === 0) {
        Swal.fire({ icon:'info', title:'Sin coincidencias', text:'No se encontraron coincidencias exactas (1 a 1) por monto. Los pagos múltiples o montos repetidos requieren conciliación manual.' });
        return;
    }

    const confirm = await Swal.fire({
        title: `¿Ejecutar ${matchesToSend.length} conciliaciones?`,
        text: `El sistema encontró ${matchesToSend.length} pares exactos ($0.00 dif). Se conciliarán automáticamente.`,
        icon: 'question',
        showCancelButton: true,
        confirmButtonColor: '#10b981',
        confirmButtonText: 'Sí, Ejecutar Lote',
        cancelButtonText: 'Cancelar'
    });

    if (!confirm.isConfirmed) return;

    try {
        Swal.fire({ title: 'Procesando...', text: 'Conciliando registros en lote...', allowOutsideClick: false, didOpen: () => { Swal.showLoading(); } });
        
        const res = await fetch('/api/EnlaceComercialPro/conciliacion-masiva', {
            method: 'POST',
            headers: { 'Content-Type': 'application/json' },
            body: JSON.stringify(matchesToSend)
        });
        
        const data = await res.json();
        if (!res.ok) throw new Error(data.error || 'Error en conciliación masiva');
        
        limpiarSeleccion();
        await cargarDatos();
        
        Swal.fire({ icon:'success', title:'¡AutoMatch Exitoso!', text:`Se han conciliado ${data.procesados} registros de manera automática.`, timer:3000, showConfirmButton:false });
    } catch (e) {
        Swal.fire({ icon:'error', title:'Error', text: e.message });
    }
}

function filtrarPanel(panel) {
    const q = document.getElementById(panel === 'banco' ? 'filtroBanco' : 'filtroRep').value.toLowerCase();
    const rows = document.querySelectorAll(panel === 'banco' ? '#tbodyBanco tr' : '#tbodyReps tr');
    rows.forEach(r => { 
        if(r.textContent.toLowerCase().includes(q)) {
            r.style.display = '';
        } else {
            r.style.display = 'none';
        }
    });
}

function actualizarKPIs() {
    const sinConc  = dataBanco.filter(r => !(r.conciliado == 1 || r.conciliado === true)).length;
    const conc     = dataBanco.filter(r => r.conciliado == 1 || r.conciliado === true).length;
    const repsSin  = dataReps.filter(r  => !(r.conciliado == 1 || r.conciliado === true)).length;
    
    document.getElementById('kpiSinConc').textContent = sinConc;
    document.getElementById('kpiConc').textContent    = conc;
    document.getElementById('kpiRepsSin').textContent = repsSin;
}

function fmtFecha(str) {
    if (!str) return '-';
    try { 
        const d = new Date(str);
        return d.toLocaleDateString('es-MX', { day: '2-digit', month: 'short', year:'numeric' }).replace('.','');
    } catch { return escHtml(str); }
}
function fmtNum(n) {
    return parseFloat(n||0).toLocaleString('es-MX',{minimumFractionDigits:2});
}
</script>
");
            }
            );
        }
    }
}
#pragma warning restore 1591
