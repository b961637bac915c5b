/*
 * Serves a page for browsing one company's stored CFDI documents at a time. The server renders a
 * static shell, and browser script does all data work against the /api/ADD endpoints. On load the
 * script resolves the active company by its RFC, or falls back to the first listed company.
 * seleccionarEmpresa then stores that company's metadata and content database names in page-wide
 * variables, reveals the hidden panels, and loads statistics and page 1. Filtering, paging, the
 * detail modal and the XML download all read those variables, so none of them work until a company
 * has been selected.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_ADD_Explorador), @"mvc.1.0.view", @"/Views/ADD/Explorador.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using EnlaceComercialPro;
    using System;
    using System.Net.Mail;
    using System.Net.NetworkInformation;
    using System.Text.Encodings.Web;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore;
    using Microsoft.AspNetCore.Authentication;
    using Microsoft.AspNetCore.Authentication.Cookies;
    using Microsoft.AspNetCore.Authorization;
    using Microsoft.AspNetCore.Http;
    using Microsoft.AspNetCore.Http.Features;
    using Microsoft.AspNetCore.Http.Metadata;
    using Microsoft.AspNetCore.HttpOverrides;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.ApplicationModels;
    using Microsoft.AspNetCore.Mvc.Controllers;
    using Microsoft.AspNetCore.Mvc.Core;
    using Microsoft.AspNetCore.Mvc.Diagnostics;
    using Microsoft.AspNetCore.Mvc.Filters;
    using Microsoft.AspNetCore.Mvc.Infrastructure;
    using Microsoft.AspNetCore.Mvc.ModelBinding;
    using Microsoft.AspNetCore.Mvc.Razor;
    using Microsoft.AspNetCore.Mvc.Razor.TagHelpers;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.Routing;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    using Microsoft.AspNetCore.Razor;
    using Microsoft.AspNetCore.Razor.Hosting;
    using Microsoft.AspNetCore.Razor.Runtime.TagHelpers;
    using Microsoft.AspNetCore.RateLimiting;
    using System.Threading.RateLimiting;
    using Microsoft.AspNetCore.Builder;
    using Microsoft.AspNetCore.Hosting;
    using Microsoft.AspNetCore.Server.Kestrel.Core;
    using Microsoft.AspNetCore.Routing;
    using Google.Apis.Auth.OAuth2;
    using Google.Apis.Calendar.v3;
    using Google.Apis.Calendar.v3.Data;
    using Google.Apis.Services;
    using Google.Apis.Util.Store;
    using System.Security.Claims;
    using System.ComponentModel.DataAnnotations;
    using Microsoft.AspNetCore.DataProtection;
    using MailKit.Security;
    using MimeKit;

#line default
#line hidden
#nullable restore
    /// <summary>
    /// Renders the ADD explorer view; this metadata attribute and the assembly-level attribute at
    /// the top both tie the type to the /Views/ADD/Explorador.cshtml path, which is how the view is
    /// located. The model type is dynamic and no model member is read, so an action can return this
    /// view with or without a model. CreateNewOnMetadataUpdate tells hot reload to replace the
    /// whole type with a new one instead of patching it in place.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/ADD/Explorador.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_ADD_Explorador : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #line hidden
        /// <summary>
        /// The Razor page activator sets this and the other RazorInject properties before
        /// ExecuteAsync runs. The default! initializer only silences nullable warnings, so these
        /// members are null during construction and can be relied on only after activation. This
        /// one resolves model expressions for tag helpers.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        /// <summary>
        /// Injected URL helper for building routes. The script in this page writes its /api/ADD
        /// paths as literal strings, so renaming those routes on the server means editing the
        /// strings in the Scripts section, not anything that goes through this helper.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        /// <summary>
        /// Invokes view components by name; like every RazorInject property here it has a private
        /// setter, so only the activator assigns it.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        /// <summary>
        /// Serializes values to JSON for embedding in markup. The row click handlers in the script
        /// are built with the browser's JSON.stringify followed by escHtml, so this helper plays no
        /// part in that path.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        /// <summary>
        /// HTML helper whose dynamic type argument matches the RazorPage&lt;dynamic&gt; base, so
        /// the activator can contextualize it for this view and its ViewData.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
        #line hidden
        #pragma warning disable 1998
        /// <summary>
        /// Writes the whole page in one pass: it sets the title and layout, emits the static
        /// markup, and registers the Scripts section without awaiting anything, which is why
        /// warning 1998 (async method without await) is disabled above. The script touches element
        /// ids only from its DOMContentLoaded listener, which waits until the whole document is
        /// parsed, so it works wherever the layout places the section.
        /// </summary>
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore

    // ViewData is shared between this page and its layout, so a layout that reads the Title key
    // receives this string. It can be set anywhere in ExecuteAsync, because the layout is rendered
    // only after this method finishes.
    ViewData["Title"] = "Explorador ADD – Almacén Digital";
    // The ~ resolves from the application root. The markup written below becomes the layout's
    // body, and the Scripts section defined at the end is emitted where the layout renders a
    // section with that name.
    Layout = "~/Views/Shared/_Layout.cshtml";

#line default
#line hidden
#nullable disable
            // Static markup whose element ids form the contract with the script: the st-*
            // counters, f-* filter inputs, tbody-add, paginacion, pag-info, resultado-info,
            // detalle-body and btn-xml-download are all looked up by id, so renaming one on either
            // side breaks that feature. The four data panels start hidden with display:none, and
            // seleccionarEmpresa clears it. The tipo-I/E/P/N classes are picked by appending the
            // comprobante type letter, and the filter select sends those same letters as tipo. A
            // counter shows 0 when its type is absent from the statistics response.
            WriteLiteral(@"
<style>
    .add-hero { background: linear-gradient(135deg, #1a1a2e 0%, #16213e 50%, #0f3460 100%); border-radius: 16px; padding: 28px 32px; color: #fff; margin-bottom: 24px; }
    .add-hero h2 { font-weight: 800; font-size: 1.6rem; letter-spacing: -.5px; }
    .add-hero .subtitle { opacity: .7; font-size: .85rem; }
    .stat-card { background: #fff; border-radius: 14px; padding: 20px; border: 1px solid #e8ecf1; transition: all .2s; }
    .stat-card:hover { transform: translateY(-3px); box-shadow: 0 8px 25px rgba(0,0,0,.08); }
    .stat-card .stat-num { font-size: 1.8rem; font-weight: 800; }
    .stat-card .stat-label { font-size: .75rem; color: #6c757d; text-transform: uppercase; letter-spacing: 1px; font-weight: 600; }
    .badge-aso { font-size: .65rem; padding: 3px 7px; border-radius: 6px; font-weight: 700; }
    .badge-contab { background: #d4edda; color: #155724; }
    .badge-comerc { background: #cce5ff; color: #004085; }
    .badge-bancos { background: #fff3cd; color: #856404; }
    .badge-sinaso { background: #f8d7da; color: #721c24; }
    .filter-panel { background: #f8f9fb; border-radius: 14px; padding: 20px; border: 1px solid #e8ecf1; margin-bottom: 20px; }
    .table-add th { font-size: .7rem; text-transform: uppercase; letter-spacing: 1px; color: #6c757d; background: #f8f9fb; border-bottom: 2px solid #e8ecf1; }
    .table-add td { font-size: .82rem; vertical-align: middle; }
    .table-add tr { transition: background .15s; cursor: pointer; }
    .table-add tr:hover { background: #eef2ff !important; }
    .tipo-I { color: #0d6efd; font-weight: 800; }
    .tipo-E { color: #dc3545; font-weight: 800; }
    .tipo-P { color: #198754; font-weight: 800; }
    .tipo-N { color: #6f42c1; font-weight: 800; }
    .pagination-add .page-link { border-radius: 8px; margin: 0 2px; font-size: .8rem; font-weight: 600; }
    .empresa-selector { background: linear-gradient(135deg, #667eea 0%, #764ba2 100%); color: #fff; border-radius: 12px; padding: 14px 20px; cursor: pointer; transition: all .2s; border: 3px solid transparent; }
    .empresa-selector:hover, .empresa-selector.active { transform: scale(1.03); border-color: #ffd700; box-shadow: 0 6px 20px rgba(102,126,234,.4); }
    .modal-detalle .modal-content { border-radius: 16px; border: none; }
    .modal-detalle .modal-header { background: linear-gradient(135deg, #1a1a2e 0%, #0f3460 100%); color: #fff; border-radius: 16px 16px 0 0; }
    #detalle-body .detail-row { display: flex; justify-content: space-between; padding: 6px 0; border-bottom: 1px solid #f0f0f0; }
    #detalle-body .detail-label { font-size: .75rem; color: #6c757d; font-weight: 600; text-transform: uppercase; }
    #detalle-body .detail-value { font-weight: 700; font-size: .88rem; }
    .loading-spinner { display: inline-block; width: 20px; height: 20px; border: 3px solid rgba(0,0,0,.1); border-radius: 50%; border-top-color: #0d6efd; animation: spin .6s linear infinite; }
    @keyframes spin { to { transform: rotate(360deg); } }
</style>

<!-- HERO con empresa integrada -->
<div class=""add-hero"">
    <div class=""d-flex align-items-center justify-content-between mb-2"">
        <div>
            <h2><i class=""fa fa-database me-2""></i>Explorador Almacén Digital (ADD)</h2>
            <div class=""subtitle"">Visualización directa de los CFDI almacenados en BriteVex · Relaciones con Contabilidad, Comercial y Bancos</div>
        </div>
        <div id=""stats-mini"" class=""text-end"" style=""min-width:180px;""></div>
    </div>
    <!-- Empresa activa (se inyecta aquí dinámicamente) -->
    <div class=""mt-3 pt-3"" style=""border-top: 1px solid rgba(255,255,255,.15);"">
        <div class=""d-flex align-items-center justify-content-between flex-wrap gap-2"" id=""hero-empresa"">
            <div class=""d-flex align-items-center"" id=""empresa-info"">
                <div class=""loading-spinner me-2"" style=""border-top-color:#fff;""></div>
                <span style=""opacity:.6; font-size:.85rem;"">Conectando al ADD...</span>
            </div>
        </div>
        <!-- Otras empresas (ocultas por defecto) -->
        <div id=""otras-empresas-wrap"" style=""display:none;"" class=""mt-3"">
            <div class=""row g-2"" id=""otras-empresas-row""></div>
        </div>
    </div>
</div>

<!-- ESTADÍSTICAS -->
<div class=""row g-3 mb-4"" id=""stats-container"" style=""display:none;"">
    <div class=""col-md-3""><div class=""stat-card text-center""><div class=""stat-num text-primary"" id=""st-facturas"">-</div><div class=""stat-label"">Facturas (I)</div></div></div>
    <div class=""col-md-3""><div class=""stat-card text-center""><div class=""stat-num text-success"" id=""st-pagos"">-</div><div class=""stat-label"">Pagos (P)</div></div></div>
    <div class=""col-md-3""><div class=""stat-card text-center""><div class=""stat-num text-danger"" id=""st-notas"">-</div><div class=""stat-label"">Notas Crédito (E)</div></div></div>
    <div class=""col-md-3""><div class=""stat-card text-center""><div class=""stat-num text-purple"" id=""st-nominas"">-</div><div class=""stat-label"">Nóminas (N)</div></div></div>
</div>

<!-- ASOCIACIONES -->
<div class=""row g-3 mb-4"" id=""aso-container"" style=""display:none;"">
    <div class=""col-md-3""><div class=""stat-card text-center""><div class=""stat-num text-success"" id=""st-contab"">-</div><div class=""stat-label""><span class=""badge badge-aso badge-contab"">Contabilidad</span></div></div></div>
    <div class=""col-md-3""><div class=""stat-card text-center""><div class=""stat-num text-primary"" id=""st-comerc"">-</div><div class=""stat-label""><span class=""badge badge-aso badge-comerc"">Comercial</span></div></div></div>
    <div class=""col-md-3""><div class=""stat-card text-center""><div class=""stat-num"" style=""color:#856404;"" id=""st-bancos"">-</div><div class=""stat-label""><span class=""badge badge-aso badge-bancos"">Bancos</span></div></div></div>
    <div class=""col-md-3""><div class=""stat-card text-center""><div class=""stat-num text-danger"" id=""st-sinaso"">-</div><div class=""stat-label""><span class=""badge badge-aso badge-sinaso"">Sin Asociar</span></div></div></div>
</div>

<!-- FILTROS -->
<div class=""filter-panel"" id=""filter-panel"" style=""display:none;"">
    <div class=""row g-2 align-items-end"">
        <div class=""col-md-2"">
            <label class=""form-label small fw-bold"">Tipo</label>
            <select class=""form-select form-select-sm"" id=""f-tipo"">
                <option value="""">Todos</option>
                <option value=""I"">Ingreso (I)</option>
                <option value=""E"">Egreso / NC (E)</option>
                <option value=""P"">Pago (P)</option>
                <option value=""N"">Nómina (N)</option>
            </select>
        </div>
        <div class=""col-md-2"">
            <label class=""form-label small fw-bold"">RFC Emisor</label>
            <input type=""text"" class=""form-control form-control-sm"" id=""f-rfc-emisor"" placeholder=""Buscar..."">
        </div>
        <div class=""col-md-2"">
            <label class=""form-label small fw-bold"">RFC Receptor</label>
            <input type=""text"" class=""form-control form-control-sm"" id=""f-rfc-receptor"" placeholder=""Buscar..."">
        </div>
        <div class=""col-md-1"">
            <label class=""form-label small fw-bold"">Folio</label>
            <input type=""text"" class=""form-control form-control-sm"" id=""f-folio"" placeholder=""#"">
        </div>
        <div class=""col-md-2"">
            <label class=""form-label small fw-bold"">Desde</label>
            <input type=""date"" class=""form-control form-control-sm"" id=""f-desde"">
        </div>
        <div class=""col-md-2"">
            <label class=""form-label small fw-bold"">Hasta</label>
            <input type=""date"" class=""form-control form-control-sm"" id=""f-hasta"">
        </div>
        <div class=""col-md-1"">
            <button class=""btn btn-sm btn-primary w-100 fw-bold"" onclick=""buscar(1)""><i class=""fa fa-search""></i></button>
        </div>
    </div>
    <div class=""row g-2 mt-2"">
        <div class=""col-md-4"">
            <label class=""form-label small fw-bold"">UUID</label>
            <input type=""text"" class=""form-control form-control-sm font-monospace"" id=""f-uuid"" placeholder=""Buscar por UUID..."">
        </div>
        <div class=""col-md-8 text-end pt-4"">
            <span class=""small text-muted fw-bold"" id=""resultado-info""></span>
        </div>
    </div>
</div>

<!-- TABLA RESULTADOS -->
<div id=""tabla-container"" style=""display:none;"">
    <div class=""table-responsive"" style=""max-height: 520px; overflow-y: auto;"">
        <table class=""table table-sm table-add"">
            <thead class=""sticky-top"">
                <tr>
                    <th class=""ps-3"">Tipo</th>
                    <th>Fecha</th>
                    <th>Folio</th>
                    <th>Emisor</th>
                    <th>Receptor</th>
                    <th class=""text-end"">Total</th>
                    <th>Método</th>
                    <th class=""text-center"">Relaciones</th>
                    <th>Estado</th>
                </tr>
            </thead>
            <tbody id=""tbody-add""></tbody>
        </table>
    </div>
    <!-- Paginación -->
    <nav class=""mt-3 d-flex justify-content-between align-items-center"">
        <span class=""small text-muted fw-bold"" id=""pag-info""></span>
        <ul class=""pagination pagination-sm pagination-add mb-0"" id=""paginacion""></ul>
    </nav>
</div>

<!-- MODAL DETALLE -->
<div class=""modal fade modal-detalle"" id=""modalDetalle"" tabindex=""-1"">
    <div class=""modal-dialog modal-lg modal-dialog-scrollable"">
        <div class=""modal-content"">
            <div class=""modal-header"">
                <h5 class=""modal-title fw-bold""><i class=""fa fa-file-invoice me-2""></i>Detalle del Comprobante</h5>
                <button type=""button"" class=""btn-close btn-close-white"" data-bs-dismiss=""modal""></button>
            </div>
            <div class=""modal-body"" id=""detalle-body"">
                <div class=""text-center py-5""><div class=""loading-spinner""></div></div>
            </div>
            <div class=""modal-footer"">
                <button type=""button"" class=""btn btn-sm btn-outline-primary"" id=""btn-xml-download""><i class=""fa fa-download me-1""></i>Descargar XML</button>
                <button type=""button"" class=""btn btn-sm btn-secondary"" data-bs-dismiss=""modal"">Cerrar</button>
            </div>
        </div>
    </div>
</div>

");
            // Registers the Scripts section as a delegate that runs when the layout renders that
            // section. The script keeps page-wide state in empresaActual, dbMeta, dbContent,
            // paginaActual and window._empresasData. Card ids and seleccionarEmpresa arguments are
            // positions in the full company array, which is why the other cards use data.indexOf
            // instead of their filtered position. Example: with four companies and the active RFC
            // matching index 2, the other cards are emp-0, emp-1 and emp-3. The RFC comparison
            // trims and uppercases both sides, and a failed empresa-activa request is swallowed,
            // which leaves index 0.
            DefineSection("Scripts", async() => {
                // escHtml turns null or undefined into an empty string and entity-encodes &, <, >
                // and both quote kinds. Row handlers apply JSON.stringify and then escHtml, so
                // quotes survive inside the attribute and the browser decodes them back into a
                // string literal. buscar sends only non-empty filters, with porPagina set to 50.
                // Pagination shows up to three pages on either side: page 5 of 20 lists 2 to 8,
                // and page 1 lists 1 to 4. verDetalle fetches concepts and taxes in parallel and
                // reassigns the button's onclick, so the download always targets the last opened
                // document.
                WriteLiteral(@"
<script>
    let empresaActual = null;
    let dbMeta = '';
    let dbContent = '';
    let paginaActual = 1;

    function escHtml(v) {
        return String(v ?? '').replace(/[&<>""']/g, ch => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '""': '&quot;', ""'"": '&#39;' }[ch]));
    }

    async function cargarEmpresas() {
        try {
            let rfcActivo = '';
            try {
                const rActive = await fetch('/api/ADD/empresa-activa');
                const dActive = await rActive.json();
                rfcActivo = (dActive.rfc || '').trim().toUpperCase();
            } catch(e) { }

            const res = await fetch('/api/ADD/empresas');
            if (!res.ok) throw new Error((await res.json()).error);
            const data = await res.json();

            if (!data.length) {
                document.getElementById('empresa-info').innerHTML = '<span style=""opacity:.6;"">No se encontraron empresas en el ADD.</span>';
                return;
            }

            window._empresasData = data;

            // Buscar la empresa que coincide con Comercial; si no hay match, tomar la primera
            let idxPrincipal = 0;
            if (rfcActivo) {
                const found = data.findIndex(e => (e.RFC || '').trim().toUpperCase() === rfcActivo);
                if (found >= 0) idxPrincipal = found;
            }
            const principal = data[idxPrincipal];
            const otras = data.filter((_, i) => i !== idxPrincipal);

            // Inyectar empresa principal en el hero
            const heroEmp = document.getElementById('hero-empresa');
            heroEmp.innerHTML = `
                <div class=""d-flex align-items-center"">
                    <i class=""fa fa-building me-3"" style=""font-size:1.6rem; opacity:.7;""></i>
                    <div>
                        <div class=""fw-bold"" style=""font-size:1rem;"">${escHtml(principal.NombreEmpresa)}</div>
                        <div style=""opacity:.6; font-size:.75rem;"">RFC: ${escHtml(principal.RFC || 'N/A')} · <span class=""font-monospace"">Index: ${escHtml(principal.GuidCompany || 'N/A')}</span></div>
                    </div>
                    <span class=""badge bg-warning text-dark ms-3"" style=""font-size:.65rem;"">★ EMPRESA ACTIVA</span>
                </div>
                ${otras.length > 0 ? `<button class=""btn btn-sm px-3"" id=""btn-toggle-otras"" style=""font-size:.72rem; border-radius:20px; border: 1px solid rgba(255,255,255,.3); color: #fff;"" onclick=""toggleOtras()"">
                    <i class=""fa fa-eye me-1""></i> Otras empresas (${otras.length})
                </button>` : ''}
            `;

            // Inyectar tarjetas de otras empresas
            if (otras.length > 0) {
                const otrasRow = document.getElementById('otras-empresas-row');
                otrasRow.innerHTML = otras.map(e => {
                    const idx = data.indexOf(e);
                    return `<div class=""col-md-4"">
                        <div class=""empresa-selector"" id=""emp-${idx}"" onclick=""seleccionarEmpresa(${idx})""
                             style=""background: rgba(255,255,255,.1); padding: 10px 14px; border-color: rgba(255,255,255,.2);"">
                            <div class=""d-flex align-items-center"">
                                <i class=""fa fa-building me-2"" style=""font-size:1rem; opacity:.5;""></i>
                                <div>
                                    <div class=""fw-bold"" style=""font-size:.8rem;"">${escHtml(e.NombreEmpresa)}</div>
                                    <div style=""opacity:.5; font-size:.65rem;"">RFC: ${escHtml(e.RFC || 'N/A')}</div>
                                    <div style=""opacity:.3; font-size:.58rem;"" class=""font-monospace"">Index: ${escHtml(e.GuidCompany || 'N/A')}</div>
                                </div>
                            </div>
                        </div>
                    </div>`;
                }).join('');
            }

            // AUTO-CARGAR la empresa principal
            seleccionarEmpresa(idxPrincipal);
        } catch(e) {
            document.getElementById('empresa-info').innerHTML = `<span class=""text-danger"">${escHtml(e.message)}</span>`;
        }
    }

    function toggleOtras() {
        const wrap = document.getElementById('otras-empresas-wrap');
        const btn = document.getElementById('btn-toggle-otras');
        if (wrap.style.display === 'none') {
            wrap.style.display = '';
            btn.innerHTML = '<i class=""fa fa-eye-slash me-1""></i> Ocultar';
        } else {
            wrap.style.display = 'none';
            btn.innerHTML = '<i class=""fa fa-eye me-1""></i> Otras empresas (' + document.querySelectorAll('#otras-empresas-row .empresa-selector').length + ')';
        }
    }

    async function seleccionarEmpresa(idx) {
        const emp = window._empresasData[idx];
        empresaActual = emp;
        dbMeta = emp.DB_DocumentsMetadata;
        dbContent = emp.DB_DocumentsContent;

        // Visual: quitar active de todas y ponerlo solo en la seleccionada
        document.querySelectorAll('.empresa-selector').forEach(el => {
            el.classList.remove('active');
            el.style.opacity = '0.5';
        });
        const selCard = document.getElementById('emp-' + idx);
        if (selCard) {
            selCard.classList.add('active');
            selCard.style.opacity = '1';
        }

        // Mostrar paneles
        ['stats-container', 'aso-container', 'filter-panel', 'tabla-container'].forEach(id => document.getElementById(id).style.display = '');

        // Cargar estadísticas y comprobantes
        cargarEstadisticas();
        buscar(1);
    }

    async function cargarEstadisticas() {
        try {
            const res = await fetch(`/api/ADD/estadisticas?dbMeta=${encodeURIComponent(dbMeta)}`);
            const data = await res.json();

            // Resumen por tipo
            const r = data.resumen || [];
            const get = (tipo) => r.find(x => x.TipoComprobante === tipo) || { Cantidad: 0, MontoTotal: 0 };
            document.getElementById('st-facturas').innerText = get('I').Cantidad.toLocaleString();
            document.getElementById('st-pagos').innerText = get('P').Cantidad.toLocaleString();
            document.getElementById('st-notas').innerText = get('E').Cantidad.toLocaleString();
            document.getElementById('st-nominas').innerText = get('N').Cantidad.toLocaleString();

            const miniHtml = `<span class=""fw-bold fs-5"">${r.reduce((s,x) => s + x.Cantidad, 0).toLocaleString()}</span><br><span style=""font-size:.7rem;opacity:.7"">DOCUMENTOS TOTALES</span>`;
            document.getElementById('stats-mini').innerHTML = miniHtml;

            // Asociaciones
            const a = data.asociaciones || {};
            document.getElementById('st-contab').innerText = (a.EnContabilidad || 0).toLocaleString();
            document.getElementById('st-comerc').innerText = (a.EnComercial || 0).toLocaleString();
            document.getElementById('st-bancos').innerText = (a.EnBancos || 0).toLocaleString();
            document.getElementById('st-sinaso').innerText = (a.SinAsociar || 0).toLocaleString();
        } catch(e) {
            console.error(""Error stats:"", e);
        }
    }

    async function buscar(pagina) {
        paginaActual = pagina;
        const params = new URLSearchParams({ dbMeta, pagina, porPagina: 50 });

        const tipo = document.getElementById('f-tipo').value;
        const rfcEmisor = document.getElementById('f-rfc-emisor').value;
        const rfcReceptor = document.getElementById('f-rfc-receptor').value;
        const folio = document.getElementById('f-folio').value;
        const uuid = document.getElementById('f-uuid').value;
        const desde = document.getElementById('f-desde').value;
        const hasta = document.getElementById('f-hasta').value;

        if (tipo) params.set('tipo', tipo);
        if (rfcEmisor) params.set('rfcEmisor', rfcEmisor);
        if (rfcReceptor) params.set('rfcReceptor', rfcReceptor);
        if (folio) params.set('folio', folio);
        if (uuid) params.set('uuid', uuid);
        if (desde) params.set('fechaDesde', desde);
        if (hasta) params.set('fechaHasta', hasta);

        const tbody = document.getElementById('tbody-add');
        tbody.innerHTML = '<tr><td colspan=""9"" class=""text-center py-4""><div class=""loading-spinner""></div> Consultando ADD...</td></tr>';

        try {
            const res = await fetch(`/api/ADD/comprobantes?${params}`);
            const result = await res.json();
            if (!res.ok) throw new Error(result.error);

            document.getElementById('resultado-info').innerText = `${result.total.toLocaleString()} resultados encontrados`;
            document.getElementById('pag-info').innerText = `Página ${result.pagina} de ${result.totalPaginas}`;

            if (!result.data.length) {
                tbody.innerHTML = '<tr><td colspan=""9"" class=""text-center text-muted py-4"">Sin resultados para este filtro.</td></tr>';
                return;
            }

            tbody.innerHTML = result.data.map(c => {
                const tipoClass = `tipo-${c.TipoComprobante}`;
                const tipoLabel = { I: 'Ingreso', E: 'Egreso', P: 'Pago', N: 'Nómina' }[c.TipoComprobante] || c.TipoComprobante;
                const fecha = c.Fecha ? new Date(c.Fecha).toLocaleDateString() : '';
                const total = c.Total ? parseFloat(c.Total).toLocaleString('es-MX', { style: 'currency', currency: c.Moneda || 'MXN' }) : '$0.00';
                
                let badges = '';
                if (c.IsAsoContabilidad) badges += '<span class=""badge badge-aso badge-contab me-1"">CONT</span>';
                if (c.IsAsoComercial) badges += '<span class=""badge badge-aso badge-comerc me-1"">COM</span>';
                if (c.IsAsoBancos) badges += '<span class=""badge badge-aso badge-bancos me-1"">BAN</span>';
                if (!c.IsAsoContabilidad && !c.IsAsoComercial && !c.IsAsoBancos) badges = '<span class=""badge badge-aso badge-sinaso"">—</span>';

                let statusBg = c.Status === 'active' ? 'bg-success' : 'bg-danger';
                let statusLabel = c.Status === 'active' ? 'Vigente' : (c.CancelStatus || c.Status || 'N/A');

                return `
                <tr onclick=""verDetalle(${escHtml(JSON.stringify(String(c.GuidDocument)))}, ${escHtml(JSON.stringify(String(c.UUID)))})"">
                    <td class=""ps-3""><span class=""${escHtml(tipoClass)}"">${escHtml(tipoLabel)}</span></td>
                    <td class=""text-nowrap"">${escHtml(fecha)}</td>
                    <td class=""fw-bold"">${escHtml((c.Serie || '') + (c.Folio || ''))}</td>
                    <td><span class=""fw-bold"">${escHtml((c.NombreEmisor || '').substring(0, 30))}</span><br><span class=""text-muted"" style=""font-size:.7rem;"">${escHtml(c.RfcEmisor || '')}</span></td>
                    <td><span class=""fw-bold"">${escHtml((c.NombreReceptor || '').substring(0, 30))}</span><br><span class=""text-muted"" style=""font-size:.7rem;"">${escHtml(c.RfcReceptor || '')}</span></td>
                    <td class=""text-end fw-800"">${escHtml(total)}</td>
                    <td class=""small"">${escHtml(c.MetodoPago || '')}</td>
                    <td class=""text-center"">${badges}</td>
                    <td><span class=""badge ${statusBg} bg-opacity-15 text-${c.Status === 'active' ? 'success' : 'danger'} fw-bold"" style=""font-size:.7rem;"">${escHtml(statusLabel)}</span></td>
                </tr>`;
            }).join('');

            // Paginación
            renderPaginacion(result.pagina, result.totalPaginas);
        } catch(e) {
            tbody.innerHTML = `<tr><td colspan=""9"" class=""text-center text-danger py-4"">${escHtml(e.message)}</td></tr>`;
        }
    }

    function renderPaginacion(actual, total) {
        const ul = document.getElementById('paginacion');
        let html = '';
        html += `<li class=""page-item ${actual <= 1 ? 'disabled' : ''}""><a class=""page-link"" href=""#"" onclick=""buscar(${actual-1});return false;"">«</a></li>`;
        
        let start = Math.max(1, actual - 3);
        let end = Math.min(total, actual + 3);
        for (let i = start; i <= end; i++) {
            html += `<li class=""page-item ${i === actual ? 'active' : ''}""><a class=""page-link"" href=""#"" onclick=""buscar(${i});return false;"">${i}</a></li>`;
        }
        
        html += `<li class=""page-item ${actual >= total ? 'disabled' : ''}""><a class=""page-link"" href=""#"" onclick=""buscar(${actual+1});return false;"">»</a></li>`;
        ul.innerHTML = html;
    }

    async function verDetalle(guidDocument, uuid) {
        const modal = new bootstrap.Modal(document.getElementById('modalDetalle'));
        const body = document.getElementById('detalle-body');
        body.innerHTML = '<div class=""text-center py-5""><div class=""loading-spinner""></div> Cargando detalle...</div>';
        modal.show();

        try {
            // Buscar el comprobante en los datos ya cargados
            const rows = document.querySelectorAll('#tbody-add tr');
            // Cargar conceptos
            const [concRes, impRes] = await Promise.all([
                fetch(`/api/ADD/conceptos?dbMeta=${encodeURIComponent(dbMeta)}&guidDocument=${encodeURIComponent(guidDocument)}`),
                fetch(`/api/ADD/impuestos?dbMeta=${encodeURIComponent(dbMeta)}&guidDocument=${encodeURIComponent(guidDocument)}`)
            ]);
            const conceptos = await concRes.json();
            const impuestos = await impRes.json();

            let html = `
                <div class=""mb-3"">
                    <div class=""detail-row""><span class=""detail-label"">UUID</span><span class=""detail-value font-monospace text-primary"">${escHtml(uuid)}</span></div>
                </div>
                <h6 class=""fw-bold text-muted small text-uppercase mt-4 mb-2 border-bottom pb-2""><i class=""fa fa-list me-1""></i> Conceptos / Partidas (${conceptos.length})</h6>
            `;

            if (conceptos.length) {
                html += `<div class=""table-responsive"" style=""max-height:300px;""><table class=""table table-sm table-hover"">
                    <thead><tr><th>#</th><th>Clave</th><th>Descripción</th><th class=""text-end"">Cant</th><th class=""text-end"">P.U.</th><th class=""text-end"">Importe</th></tr></thead><tbody>`;
                conceptos.forEach((c, i) => {
                    html += `<tr>
                        <td class=""small text-muted"">${i+1}</td>
                        <td class=""small font-monospace"">${escHtml(c.CveProdSer || '')}</td>
                        <td class=""fw-bold small"">${escHtml(c.Descripcion || '')}</td>
                        <td class=""text-end small"">${parseFloat(c.Cantidad || 0).toFixed(2)}</td>
                        <td class=""text-end small"">$${parseFloat(c.ValorUnitario || 0).toFixed(2)}</td>
                        <td class=""text-end fw-bold small"">$${parseFloat(c.Importe || 0).toFixed(2)}</td>
                    </tr>`;
                });
                html += '</tbody></table></div>';
            } else {
                html += '<div class=""text-muted small"">Sin conceptos registrados.</div>';
            }

            // Impuestos
            html += '<h6 class=""fw-bold text-muted small text-uppercase mt-4 mb-2 border-bottom pb-2""><i class=""fa fa-percent me-1""></i> Impuestos</h6>';
            if (impuestos.traslados && impuestos.traslados.length) {
                html += '<div class=""small fw-bold text-success mb-1"">Trasladados:</div><ul class=""list-unstyled small"">';
                impuestos.traslados.forEach(t => { html += `<li>• Impuesto: ${escHtml(t.Impuesto || '')} | Tasa: ${escHtml(t.TasaOCuota || '')} | Importe: $${parseFloat(t.Importe || 0).toFixed(2)}</li>`; });
                html += '</ul>';
            }
            if (impuestos.retenciones && impuestos.retenciones.length) {
                html += '<div class=""small fw-bold text-danger mb-1"">Retenidos:</div><ul class=""list-unstyled small"">';
                impuestos.retenciones.forEach(t => { html += `<li>• Impuesto: ${escHtml(t.Impuesto || '')} | Importe: $${parseFloat(t.Importe || 0).toFixed(2)}</li>`; });
                html += '</ul>';
            }

            body.innerHTML = html;

            // Botón descargar XML
            document.getElementById('btn-xml-download').onclick = () => {
                window.open(`/api/ADD/xml-content?dbContent=${encodeURIComponent(dbContent)}&guidDocument=${encodeURIComponent(guidDocument)}`, '_blank');
            };
        } catch(e) {
            body.innerHTML = `<div class=""alert alert-danger"">${escHtml(e.message)}</div>`;
        }
    }

    document.addEventListener('DOMContentLoaded', cargarEmpresas);
</script>
");
            }
            );
        }
    }
}
#pragma warning restore 1591
