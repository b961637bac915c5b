/*
 * Renders a full-width finance page inside the shared layout. It first sets two layout flags and
 * reads the per-request nonce, then defines a Styles section and writes the static markup:
 * filters, the document table, the preview and history panels, and two modals. Last it defines a
 * Scripts section that writes an anti-forgery token and four script tags. None of the markup
 * carries server data; rows, options, counts and totals are filled in by the page scripts through
 * the element ids, so those ids act as a contract. Script tags share one tag-helper execution
 * context, which ScopeManager.Begin replaces and WriteTagHelperOutputAsync restores, so tags are
 * built one at a time in order.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Finanzas_Views_FacturasBritevex), @"mvc.1.0.view", @"/Modulos/Finanzas/Views/FacturasBritevex.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Threading.Tasks;
    using EnlaceComercialPro.TagHelpers;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Razor;
    using Microsoft.AspNetCore.Mvc.Razor.TagHelpers;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.TagHelpers;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    using Microsoft.AspNetCore.Razor.Hosting;
    using Microsoft.AspNetCore.Razor.Runtime.TagHelpers;
    using Microsoft.AspNetCore.Razor.TagHelpers;

    /// <summary>
    /// The identifier is the app-relative view path this class renders for, so it has to stay in
    /// step with the view's location.
    /// </summary>
    [RazorCompiledItemMetadata("Identifier", "/Modulos/Finanzas/Views/FacturasBritevex.cshtml")]
    [System.Runtime.CompilerServices.CreateNewOnMetadataUpdate]
    internal sealed class Modulos_Finanzas_Views_FacturasBritevex : RazorPage<object>
    {
        /// <summary>
        /// These static attributes are shared by every render. Each one is handed to
        /// WriteScriptTagAsync, which copies its value into ScriptTagHelper.Src and also records it
        /// as the tag's src attribute.
        /// </summary>
        private static readonly TagHelperAttribute FirstScriptSrc = new TagHelperAttribute("src", "/js/shared-1.js", HtmlAttributeValueStyle.DoubleQuotes);
        /// <summary>
        /// The page-specific script is written between the two shared scripts, because the Scripts
        /// section calls WriteScriptTagAsync in this field order.
        /// </summary>
        private static readonly TagHelperAttribute ModuleScriptSrc = new TagHelperAttribute("src", "/js/facturas-britevex.js", HtmlAttributeValueStyle.DoubleQuotes);
        /// <summary>
        /// This attribute is written third, just before the inline nonce-only script tag.
        /// </summary>
        private static readonly TagHelperAttribute LastScriptSrc = new TagHelperAttribute("src", "/js/shared-2.js", HtmlAttributeValueStyle.DoubleQuotes);

        /// <summary>
        /// A single runner serves every tag on the page. It holds no per-tag state; each call
        /// receives the execution context to run.
        /// </summary>
        private readonly TagHelperRunner _tagHelperRunner = new TagHelperRunner();
        /// <summary>
        /// Holds the context of the tag being built. Begin overwrites it and End puts back the
        /// enclosing one, so a new tag must not start before the current one is written.
        /// </summary>
        private TagHelperExecutionContext _tagHelperExecutionContext;
        /// <summary>
        /// Created on first use by ScopeManager; it stays null until the first script tag is
        /// written.
        /// </summary>
        private TagHelperScopeManager _tagHelperScopeManager;
        /// <summary>
        /// These helper fields keep only the most recently created instances. Every script tag
        /// creates fresh helpers and reassigns these fields, so nothing carries over between tags.
        /// </summary>
        private UrlResolutionTagHelper _urlResolutionTagHelper;
        private ScriptNonceTagHelper _scriptNonceTagHelper;
        private ScriptTagHelper _scriptTagHelper;

        /// <summary>
        /// Lazily builds the scope manager with the page's own start and end writing-scope methods,
        /// so a tag's body is captured into a buffer instead of going straight to the response.
        /// </summary>
        private TagHelperScopeManager ScopeManager
        {
            get
            {
                // Lazy creation means a render that writes no tag helpers never allocates a scope
                // manager.
                if (_tagHelperScopeManager == null)
                {
                    _tagHelperScopeManager = new TagHelperScopeManager(StartTagHelperWritingScope, EndTagHelperWritingScope);
                }
                return _tagHelperScopeManager;
            }
        }

        #pragma warning disable 1998
        /// <summary>
        /// Runs the body in a fixed order: layout flags, nonce, Styles section, body markup,
        /// Scripts section. The sections are only registered here; their delegates run later, when
        /// the layout renders them, so they write at the layout's position rather than in the body.
        /// </summary>
        public override async Task ExecuteAsync()
        {
            // ViewData is shared with the layout, and the layout renders after this body. Values
            // set here are therefore visible to it; both are strings, not booleans.
            ViewData["HideSidebar"] = "true";
            // The class name is passed to the layout through ViewData, in the same way as the
            // sidebar flag.
            ViewData["ExtraBodyClass"] = "britevex-blueprint";

            // The "~/" prefix resolves from the application root, so the layout path does not
            // depend on this view's folder.
            Layout = "~/_Layout.cshtml";
            // Read once per request from HttpContext.Items. If the item is missing or is not a
            // string, the fallback is an empty string, and the inline script tag then gets an
            // empty nonce attribute. The Scripts section closure captures this local.
            var cspNonce = ViewContext.HttpContext.Items["CspNonce"] as string ?? "";

            // The section's only rule is the blue background for .btn-toggle.is-active. It is
            // written wherever the layout renders the Styles section.
            DefineSection("Styles", async() => {
                WriteLiteral(@"
        <style>
            .btn-toggle.is-active {
                background-color: #2f7dc5;
                color: #fff;
            }
        </style>
    ");
            }
            );
            // The body literal starts here. Consecutive WriteLiteral calls are written back to
            // back, so a split that falls inside an attribute still yields one unbroken attribute
            // in the HTML.
            WriteLiteral("    ");
            // Each tab button calls window.EC_openModule with a fixed module name, and only the
            // Siavue tab starts with the active class. The progress bar starts at width 0% with a
            // .25s width transition, so scripts move it by changing its width. The collector,
            // cycle and order selects start with a single empty-valued option, and each
            // data-placeholder attribute gives the text to show.
            WriteLiteral(@"

<div class=""flex flex-col gap-3"">
    <!-- Elementos de encabezado removidos para reubicar dentro de la estructura de pestañas -->

    
    <!-- Pestañas del módulo (alineadas con Indicadores) -->
    <div class=""britevex-blueprint-nav"">
      <button class=""tab-btn"" data-target=""module-indicadores"" onclick=""window.EC_openModule('Indicadores')"">Indicadores</button>
      <button class=""tab-btn active"" data-target=""module-picking"" onclick=""window.EC_openModule('Picking')"">Siavue</button>
      <button class=""tab-btn"" data-target=""module-tapetes"" onclick=""window.EC_openModule('Tapetes')"">Tapetes</button>
      <button class=""tab-btn"" data-target=""module-ordenes"" onclick=""window.EC_openModule('Ordenes')"">Ordenes CompraVenta</button>
      <button class=""tab-btn"" data-target=""module-clientes"" onclick=""window.EC_openModule('Clientes')"">Clientes</button>
      <button class=""tab-btn"" data-target=""module-facturas"" onclick=""window.EC_openModule('Facturas')"">Facturas</button>
    </div>

    <div class=""flex flex-col gap-1"">
      <p class=""text-xs uppercase tracking-[0.2em""
         style=""color:#999"">Integración BriteVex®</p>
      <h2 class=""text-3xl font-semibold tracking-wide""
          style=""color:#F2F2F2"">Facturas de LORLEREL i Factura Electrónica</h2>
    </div>

    <section class=""britevex-shell"">

    <!-- Barra de progreso centrada en la parte superior -->
    <div id=""britevex-progress""
         class=""fixed top-0 left-0 right-0 z-20""
         style=""background:#585858; border-color:#585858"">
      <div id=""britevex-progress-bar""
           class=""h-1""
           style=""background:#4C9FE1; width:0%; transition:width .25s ease""></div>
    </div>

    <!-- Controles -->
    <div class=""britevex-card"">
      <div class=""britevex-card__header"">
        <div>
          <p class=""britevex-card__eyebrow"">Colectores</p>
          <h2 class=""britevex-card__title"">Existentes en la base de datos</h2>
        </div>
        <div class=""flex items-center gap-2"">
          <button id=""britevex-refresh-btn""
                  class=""britevex-btn britevex-btn-ghost ");
            // The collectors button starts hidden with a "(0)" count; both the count and the
            // visibility are left to the scripts.
            WriteLiteral(@""">Actualizar</button>
          <button id=""britevex-collectors-btn""
                  class=""britevex-btn britevex-btn-primary hidden"">(0) Colectores</button>
        </div>
      </div>
      <div id=""britevex-control-panel"" class=""britevex-card__body py-4 px-6 grid grid-cols-12 gap-4"">

         <div class=""col-span-12 grid grid-cols-12 gap-3"">
            <div class=""col-span-12 md:col-span-3 text-base"">
              <label class=""block text-xs ");
            // This piece finishes the class attribute opened at the end of the previous literal.
            // The type select offers I, E, T, N and P, plus an empty value that means no type is
            // chosen.
            WriteLiteral(@"uppercase tracking-wide""
                     style=""color:#CCCCCC"">Serie</label>
              <select id=""family-select""
                      class=""text-base britevex-select""
                      data-placeholder=""Seleccionar..."">
                <option value="""">Colectores...</option>
              </select>
            </div>
            <div class=""col-span-12 md:col-span-3 text-base"">
              <label class=""block text-xs uppercase tracking-wide""
                     style=""color:#CCCCCC"">Docto</label>
              <div class=""grid grid-cols-3 gap-1"">
                <select id=""tipo-comprobante-select""
                        class=""col-span-1 text-base britevex-select""
                        data-placeholder=""Tipo"">
                  <option value="""">-- Tipo --</option>
                  <option value=""I"">Ingreso</option>
                  <option value=""E"">Egreso</option>
                  <option value=""T"">Traslado</option>
                  <option value=""N"">Nómina</option>
                  <option value=""P"">Pago</option>
                </select>
                <input id=""serie-input"" type=""text"" maxlength=""10""
       ");
            // Serie keeps only letters and digits and uppercases them, so typing "ab-1" leaves
            // "AB1", at most 10 characters. Folio keeps only digits, so "12a3" becomes "123", up
            // to 12 characters. Its pattern attribute matches the same rule.
            WriteLiteral(@"         placeholder=""Serie"" oninput=""this.value=this.value.replace(/[^A-Za-z0-9]/g,'').toUpperCase()""
                       class=""w-full text-base rounded-md"">
                <input id=""folio-input"" type=""text"" maxlength=""12""
                       pattern=""[0-9]{1,12}"" inputmode=""numeric""
                       placeholder=""Folio"" oninput=""this.value=this.value.replace(/[^0-9]/g,'')""
                       class=""w-full text-base rounded-md"">
              </div>
            </div>
            <div class=""col-span-12 md:col-span-1 text-base"">
              <label class=""block text-xs uppercase tracking-wide""
                     style=""color:#CCCCCC"">Fecha (aa-mm-dd)</label>
              <div class=""grid grid-cols-3 gap-1"">
                <input id=""fecha-year-input"" type=""text"" maxlength=""4""
                       placeholder=""aa"" oninput=""this.value=this.value.replace(/\D/g,'')""
");
            // All three date fields strip non-digits as the user types. The year field accepts up
            // to 4 characters even though its placeholder shows two letters.
            WriteLiteral(@"                       class=""w-full text-base rounded-md"">
                <input id=""fecha-month-input"" type=""text"" maxlength=""2""
                       placeholder=""mm"" oninput=""this.value=this.value.replace(/\D/g,'')""
                       class=""w-full text-base rounded-md"">
                <input id=""fecha-day-input"" type=""text"" maxlength=""2""
                       placeholder=""dd"" oninput=""this.value=this.value.replace(/\D/g,'')""
                       class=""w-full text-base rounded-md"">
              </div>
            </div>

            <div class=""col-span-12 md:col-span-2 text-base"">
              <label class=""block text-xs uppercase tracking-wide""
                     style=""color:#CCCCCC"">Cliente</label>
              <input id=""client-search-input"" type=""text""
                     placeholder=""Nombre o RFC"" autocomplete=""off""
      ");
            // The suggestion box starts hidden with max-height 0 and overflow-y auto, so it shows
            // nothing until scripts unhide it and give it a height.
            WriteLiteral(@"               class=""w-full text-base rounded-md"">
              <div id=""client-suggestions""
                   class=""hidden mt-1 rounded-md border text-sm overflow-hidden z-30""
                   style=""background:#FFFFFF;border-color:#585858;color:#333333;max-height:0;overflow-y:auto""></div>
            </div>
            <div class=""col-span-12 md:col-span-2 text-base"">
              <label class=""block text-xs uppercase tracking-wide""
                     style=""color:#CCCCCC"">Descr. Negocio</label>
              <input id=""busqueda_general_descripcion""
                     class=""w-full text-base rounded-md""
                     style=""border:1px solid #585858;background:#585858;color:#fff""
                     placeholder=""Buscar por Descripción"">
            </div>
            <div class=""col-span-12 md:col-span-1 text-base"">
              <label class=""block text-xs uppercase traking-wide""
           ");
            WriteLiteral(@">Status</label>
              <input type=""hidden"" id=""status_select_hidden"" value="""">
              <style>
                .status-btn { border: 1px solid #585858 !important; background: #585858 !important; color: #fff !important; }
                .status-btn.is-active { background: #E57371 !important; color: #262626 !important; }
              </style>
              <div id=""status_select"" class=""mt-1 inline-flex rounded-md overflow-hidden border ml-8"" style=""border-color:#585858"">
                <button id=""status_all_btn"" class=""status-btn is-active px-3 py-2 text-base font-semibold"">Todos</button>
                <button id=""status_pendientes_btn"" class=""status-btn px-3 py-2 text-base font-semibold"">Pend.</button>
              </div>
            </div>
            <div class=""col-span-6 md:col-span-1 text-base"">
         ");
            // Cycle and order selects follow the same empty-first-option convention as the serie
            // select, so an empty value means no filter.
            WriteLiteral(@"     <label class=""block text-xs uppercase tracking-wide""
                     style=""color:#CCCCCC"">Ciclo</label>
              <select id=""ciclos-select""
                      class=""text-base britevex-select""
                      data-placeholder=""Seleccionar..."">
                <option value="""">Ciclos...</option>
              </select>
            </div>
            <div class=""col-span-6 md:col-span-1 text-base"">
              <label class=""block text-xs uppercase tracking-wide""
                     style=""color:#CCCCCC"">Pedido</label>
              <select id=""represent-select""
                      class=""text-base britevex-select""
                      data-placeholder=""Seleccionar..."">
                <option value="""">Represent...</option>
              </select>
            </div>
            <div class=""col-span-12 md:col-span-1 text-base"">
              <label class=""block text-xs uppercase tracking-wid");
            // The form has method post and no action attribute, so a plain browser submit posts to
            // the current URL.
            WriteLiteral("e\"\r\n                     style=\"color:#999999\">Limpiar filtros</label>\r\n              <button id=\"britevex-reset-btn\"\r\n                      class=\"text-base mt-1 britevex-btn britevex-btn-danger\">Limpiar</button>\r\n            </div>\r\n\r\n         </div>\r\n\r\n      </div>\r\n\r\n      <div class=\"px-6 pb-4\">\r\n        <div id=\"britevex-control-msg\" class=\"text-sm mt-1\" style=\"color:#CCCCCC\"></div>\r\n      </div>\r\n    </div>\r\n\r\n\r\n\r\n    <form id=\"britevex-form\"\r\n          class=\"flex flex-col gap-6\"\r\n          method=\"post\">\r\n");
            WriteLiteral(@"
      <div id=""britevex-doc-list"" class=""britevex-card britevex-doc-card"">
        <div id=""britevex-doc-header"" class=""britevex-card__header britevex-doc-header px-6 py-4"">
          <div id=""britevex-doc-toolbar"" class=""britevex-doc-toolbar"">
            <div class=""britevex-doc-toolbar__left"">
              <label class=""text-base font-semibold flex items-center gap-2"" style=""color:#CCCCCC"">
                <input id=""britevex-select-all""
                       type=""checkbox""
                       class=""rounded"">
                Selec.
              </label>
              <button id=""britevex-deselect-all""
                      class=""text-base px-1.5 py-0.5 rounded-md border britevex-deselect-btn""
                      style=""border-color:#585858;background:#585858;color:#CCCCCC""
                      title=""Deseleccionar"">
                <svg class=""h-4 w-4"" viewBox=""0 0 24 24"" fill=""currentColor"">
                  <path d=""M19 6.41 17.59 5 12 10.59 6.41 5 5 6.41 10.59 12 5 17.59 6.41 19 12 13.41 17.59 19 19 17.59 13.41 12 19 6.41Z"" />
                </svg>
              </button>
              <div class=""britevex-doc-toolbar__divider hidden h-6 w-px"" style=""background:#585858""></div>
              <div class=""flex items-center gap-2 britevex-action-row"">
                <button id=""britevex-process-btn""
                        type=""submit""
                        class=""action-btn action-btn--primary britevex-btn-primary px-4 py-2 font-semibold"">Facturar </button>
                <div id=""britevex-clients-dropdown"" class=""relative"">
                  <button id=""britevex-clients-btn"" type=""button"" class=""hidden px-4 py-2 font-semibold"">Clientes</button>
                  <div id=""britevex-clients-menu"" class=""hidden absolute z-20 mt-2"">
                    <div class=""arrow""></div>
                    <div class=""menu"">
                      <div id=""clients-no-selection-submenu"" class=""px-3 py-2 text-slate-500 text-sm"">No hay clientes elegidos</div>
                      <div class=""divide-y divide-slate-100"" id=""clients-selected-submenu""></div>
                    </div>
                  </div>
                </div>

                <input id=""vista-previa-search-input"" type=""text"" name=""vista_previa_query"" placeholder=""buscar..."" class=""action-btn action-btn--secondary hidden px-3 py-2 text-sm"" autocomplete=""off"">
                <div id=""britevex-registros-dropdown"" class=""relative"">
                  <button id=""britevex-registros-btn"" type=""button"" class=""hidden px-4 py-2 font-semibold"">Registros</button>
                  <div id=""britevex-history-menu"" class=""hidden absolute z-20 mt-2"">
                    <div class=""arrow""></div>
                    <div class=""menu"">
                      <div id=""clients-no-selection-submenu"" class=""px-3 py-2 text-sm"" style=""color:#262626"">No hay clientes elegidos</div>
                      <div class=""divide-y divide-slate-100"" id=""clients-selected-submenu""></div>
                      <button data-target=""finalizados"" class=""menu-item"">Finalizados</button>
                      <button data-target=""errores"" class=""menu-item"">Errores</button>
                      <button data-target=""todos"" class=""menu-item"">Listado</button>
                    </div>
                  </div>
                </div>
                <button id=""britevex-timbrar-selected-btn"" type=""button"" class=""britevex-btn britevex-btn-secondary hidden"">Timbrar selec.</button>
                <button id=""britevex-preview-toggle"" type=""button"" class=""hidden action-btn px-3 py-2 font-semibold"">Vista previa</button>
              </div>
            </div>
            <div class=""britevex-doc-toolbar__right"">
              <select id=""britevex-summary-select"" class=""hidden text-base px-2 py-1.5 rounded-md"" style=""border:1px solid #585858; background:#fff; color:#262626"">
                <option value="""">Subtotales</option>
                <option value=""familia"">Por familia</option>
                <option value=""tipo"">Por tipo de comprobante</option>
              </select>
            </div>
          </div>
          <div id=""britevex-vista-previa-panel"" class=""hidden w-full px-6 pb-4"">
            <div class=""britevex-preview"">
              <div class=""flex items-center justify-between mb-2"">
                <div class=""font-semibold"" style=""color:#262626"">Vista previa</div>
                <input id=""britevex-preview-search"" type=""text"" placeholder=""Buscar descripción ..."" class=""rounded-md px-3 py-1.5 w-64"" style=""background:#585858; border:1px solid #585858; color:#fff"">
                <button id=""britevex-preview-close"" type=""button""
                        class=""britevex-btn britevex-btn-danger"">
                  Cerrar
                </button>
              </div>
              <div id=""britevex-preview-content"" class=""britevex-card__body--scroll""></div>
            </div>
          </div>
          <div id=""britevex-history-panel"" class=""hidden w-full px-6 pb-4"">
            <div class=""britevex-preview"">
              <div class=""flex items-center justify-between mb-2"">
                <div class=""font-semibold text-lg"" style=""color:#262626"">Registros</div>
                <button id=""britevex-history-close"" type=""button""
                        class=""britevex-btn britevex-btn-danger"">
                  Cerrar
                </button>
              </div>
              <div id=""britevex-history-content"" class=""britevex-card__body--scroll"">
                <span class=""text-sm"" style=""color:#999999"">Cargando...</span>
              </div>
            </div>
          </div>
          <div id=""britevex-card-msg"" class=""britevex-card__msg text-sm font-medium"" style=""color:#CCCCCC""></div>
        </div>
        <div id=""britevex-doc-body"" class=""britevex-card__body--scroll"">
          <table id=""britevex-doc-table"" class=""britevex-table"">
            <thead id=""britevex-doc-head"">
              <tr class=""uppercase"">
                <th class=""britevex-cell-selection text-center px-0.5"">Sel.</th>
                <th class=""px-1.5"">Ciclo</th>
                <th class=""px-1.5"">Rep</th>
                <th class=""px-1.5"">Entrega</th>
                <th class=""px-1.5"">Cliente</th>
                <th class=""britevex-cell-tipo px-1.5"">Tipo</th>
                <th class=""britevex-cell-folio px-1.5"">Folio</th>
                <th class=""px-1.5"">Descripción</th>
                <th class=""px-1.5"">Bruto</th>
                <th class=""px-1.5"">Desc</th>
                <th class=""px-1.5"">IVA</th>
                <th class=""px-1.5"">Neto</th>
                <th class=""britevex-cell-status text-center px-1.5"">Status</th>
                <th class=""britevex-cell-action text-center px-1.5"">Opciones</th>
              </tr>
            </thead>
            <tbody id=""britevex-doc-tbody"">
              <tr>
                <td colspan=""14"" class=""px-1.5 py-10 text-center"" style=""color:#D9D9D9"">Carga un período para ver los registros…</td>
              </tr>
            </tbody>
            <tfoot id=""britevex-doc-foot"" class=""hidden"">
              <tr class=""britevex-summary-row"">
                <td colspan=""8"" class=""px-4 py-3 text-right"">Subtotales</td>
                <td class=""px-4 py-3 font-mono text-right"" id=""summary-sub"">$0.00</td>
                <td class=""px-4 py-3 font-mono text-right"" id=""summary-desc"">$0.00</td>
                <td class=""px-4 py-3 font-mono text-right"" id=""summary-iva"">$0.00</td>
                <td class=""px-4 py-3 font-mono text-right"" id=""summary-total"">$0.00</td>
                <td colspan=""2""></td>
              </tr>
            </tfoot>
          </table>
          <div class=""hidden px-7 py-4"">
            <span id=""britevex-page-info"" class=""text-sm""></span>
          </div>
        </div>
      </div>
    </form>
    </section>

    <!-- Modal para seleccionar ley -->
    <div id=""britevex-ley-modal"" class=""hidden-modal"">
      <div class=""britevex-modal-window"">
        <style>
          /* Botones de filtros en modal de ley */
          .btn-ley-type {
            border: none;
            background-color: #585858;
            color: #fff;
            cursor: pointer;
            transition: background-color 0.2s ease, color 0.2s ease, box-shadow 0.2s ease;
          }
          .btn-ley-type:hover {
            background-color: #F1A829;
            color: #585858;
          }
          .btn-ley-type.is-selected {
            background-color: #E57371;
            color: #585858;
          }
          .btn-ley-type:focus-visible {
            outline: none;
            box-shadow: 0 0 0 2px #4C9FE1;
          }
        </style>
        <h3 class=""text-lg font-semibold mb-4"" style=""color:#F2F2F2"">Seleccionar Ley a Aplicar</h3>
        <p class=""text-base mb-6"" style=""color:#CCCCCC"">Selecciona cuál ley de impuestos aplicar a los registros de Cancún:</p>
        
        <div class=""flex gap-4 mb-6"">
          <button type=""button""
                  id=""filtro-todos-btn""
                  data-tipo=""T""
                  data-participantes='[999]'
                  class=""btn-ley-type flex-1 px-4 py-3 text-base font-medium transition-colors rounded is-selected"">
            Todos
          </button>
          <button type=""button""
                  id=""filtro-centro-btn""
                  data-tipo=""C""
                  data-participantes='[3]'
                  class=""btn-ley-type flex-1 px-4 py-3 text-base font-medium transition-colors rounded"">
            Centro
          </button>
          <button type=""button""
                  id=""filtro-cancun-btn""
                  data-tipo=""P""
                  data-participantes='[2, 207]'
                  class=""btn-ley-type flex-1 px-4 py-3 text-base font-medium transition-colors rounded"">
            Playa
          </button>
        </div>

        <div class=""flex gap-3"">
          <button type=""button""
                  id=""continuar-btn""
                  class=""flex-1 bg-sky-500 hover:bg-sky-600 text-white font-medium px-4 py-2 rounded"">
            Continuar
          </button>
          <button type=""button""
                  id=""cancelar-ley-btn""
                  class=""flex-1 bg-slate-300 hover:bg-slate-400 font-medium px-4 py-2 rounded transition-colors"" style=""background:#585858; color:#fff"">
            Cancelar
          </button>
        </div>
      </div>
    </div>

    <!-- Modal para configurar destinatarios de reportes -->
    <div id=""britevex-reporte-modal"" class=""hidden-modal"">
      <div class=""britevex-modal-window"" style=""max-width: 500px;"">
        <h3 class=""text-lg font-semibold mb-4"" style=""color:#262626"">📧 Configurar Destinatarios del Reporte</h3>
        <p class=""text-sm mb-4"" style=""color:#CCCCCC"">Configura quiénes recibirán un reporte por mail cuando se procesen las facturas.</p>
        
        <div class=""space-y-4"">
          <!-- Email To (Principal) -->
          <div>
            <label class=""block text-sm font-medium mb-1"" style=""color:#262626"">Para (To) *</label>
            <input type=""email"" 
                   id=""reporte-email-to"" 
                   value=""reportes@empresa.example"" 
                   class=""w-full px-3 py-2 text-sm rounded-md"" style=""border:1px solid #585858;background:#585858;color:#262626"">
            <p class=""text-xs mt-1"" style=""color:#CCCCCC"">Destinatario principal del reporte</p>
          </div>
          
          <!-- Email CC (Opcional) -->
          <div>
            <label class=""block text-sm font-medium mb-1"" style=""color:#262626"">CC (Copia)</label>
            <input type=""email"" 
                   id=""reporte-email-cc"" 
                   placeholder=""correo1@empresa.com; correo2@empresa.com"" 
                   class=""w-full px-3 py-2 text-sm rounded-md"" style=""border:1px solid #585858;background:#585858;color:#262626"">
            <p class=""text-xs mt-1"" style=""color:#CCCCCC"">Múltiples correos separados por punto y coma (;)</p>
          </div>
          
          <!-- Email BCC (Opcional) -->
          <div>
            <label class=""block text-sm font-medium mb-1"" style=""color:#262626"">CCO (Copia Oculta)</label>
            <input type=""email"" 
                   id=""reporte-email-bcc"" 
                   placeholder=""correo@empresa.com"" 
                   class=""w-full px-3 py-2 text-sm rounded-md"" style=""border:1px solid #585858;background:#585858;color:#262626"">
            <p class=""text-xs mt-1"" style=""color:#CCCCCC"">Correos separados por punto y coma (;)</p>
          </div>
          
          <!-- Asunto del correo -->
          <div>
            <label class=""block text-sm font-medium mb-1"" style=""color:#262626"">Asunto del Correo</label>
            <input type=""text"" 
                   id=""reporte-asunto"" 
                   value=""Reporte de Descarga de XML - Facturas Britevex"" 
                   class=""w-full px-3 py-2 text-sm rounded-md"" style=""border:1px solid #585858;background:#585858;color:#262626"">
          </div>
        </div>
        
        <div class=""flex gap-3 mt-6"">
          <button type=""button""
                  id=""reporte-guardar-btn""
                  class=""flex-1 bg-emerald-500 hover:bg-emerald-600 text-white font-medium px-4 py-2 rounded"">
            💾 Guardar Configuración
          </button>
          <button type=""button""
                  id=""reporte-omitir-btn""
                  class=""flex-1 bg-slate-300 hover:bg-slate-400 text-slate-700 font-medium px-4 py-2 rounded"">
            Omitir (usar predeterminado)
          </button>
        </div>
      </div>
    </div>
  </div>
");
            // Writes the token and the scripts in a fixed order. Each WriteScriptTagAsync call is
            // awaited before the next begins, which keeps the shared execution context free for
            // the following tag.
            DefineSection("Scripts", async() => {
                WriteLiteral("\r\n    ");
                // Writes the anti-forgery token as a hidden form field, next to the scripts rather
                // than inside the form, so the page scripts can read it for their own requests.
                Write(Html.AntiForgeryToken());
                WriteLiteral("\r\n    ");
                // Each unique id is distinct, so the tag-helper runtime never confuses one script
                // tag's state with another's.
                await WriteScriptTagAsync("facturas-britevex-script-1", FirstScriptSrc);
                WriteLiteral("\r\n    ");
                await WriteScriptTagAsync("facturas-britevex-script-2", ModuleScriptSrc);
                WriteLiteral("\r\n    ");
                await WriteScriptTagAsync("facturas-britevex-script-3", LastScriptSrc);
                WriteLiteral("\r\n    ");
                // This fourth script tag has no src. Its body writes only whitespace, and it gets
                // only the nonce helper, not the URL or script helpers.
                _tagHelperExecutionContext = ScopeManager.Begin("script", TagMode.StartTagAndEndTag, "facturas-britevex-script-4", async() => {
                    WriteLiteral("\r\n    ");
                });
                // The helper is created and added before its attribute values are built, so it is
                // part of the context that receives the nonce attribute.
                _scriptNonceTagHelper = CreateTagHelper<ScriptNonceTagHelper>();
                _tagHelperExecutionContext.Add(_scriptNonceTagHelper);
                // Declares a nonce attribute with exactly one value part. That part has an empty
                // prefix and carries cspNonce, so the attribute's value is the nonce string
                // unchanged.
                BeginAddHtmlAttributeValues(_tagHelperExecutionContext, "nonce", 1, HtmlAttributeValueStyle.DoubleQuotes);
                AddHtmlAttributeValue("", 0, cspNonce, 0, 0, false);
                EndAddHtmlAttributeValues(_tagHelperExecutionContext);
                // Runs the helpers, then writes the tag and closes its scope. The same
                // run-then-write order as WriteScriptTagAsync keeps the scope stack balanced.
                await _tagHelperRunner.RunAsync(_tagHelperExecutionContext);
                await WriteTagHelperOutputAsync();
                WriteLiteral("\r\n    ");
            }
            );
        }
        #pragma warning restore 1998

        /// <summary>
        /// Builds one external script tag through the shared context. It begins a scope whose body
        /// finishes immediately, adds the URL-resolution, nonce and script helpers in that order,
        /// sets Src from the attribute and turns on AppendVersion. It then runs the helpers and
        /// writes the result. With AppendVersion set, ScriptTagHelper adds a file-version query
        /// string to the src. Because the fields are reassigned on every call, two calls must never
        /// overlap.
        /// </summary>
        private async Task WriteScriptTagAsync(string uniqueId, TagHelperAttribute srcAttribute)
        {
            // The body delegate returns a completed task, so the tag has no content of its own.
            _tagHelperExecutionContext = ScopeManager.Begin("script", TagMode.StartTagAndEndTag, uniqueId, () => Task.CompletedTask);
            _urlResolutionTagHelper = CreateTagHelper<UrlResolutionTagHelper>();
            _tagHelperExecutionContext.Add(_urlResolutionTagHelper);
            _scriptNonceTagHelper = CreateTagHelper<ScriptNonceTagHelper>();
            _tagHelperExecutionContext.Add(_scriptNonceTagHelper);
            _scriptTagHelper = CreateTagHelper<ScriptTagHelper>();
            _tagHelperExecutionContext.Add(_scriptTagHelper);
            // The cast cannot fail for the three static attributes, because each was built with a
            // string value.
            _scriptTagHelper.Src = (string)srcAttribute.Value;
            _tagHelperExecutionContext.AddTagHelperAttribute(srcAttribute);
            _scriptTagHelper.AppendVersion = true;
            // Records the asp-append-version attribute with its value true, so the tag's attribute
            // list matches the property just set on the helper.
            _tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", _scriptTagHelper.AppendVersion, HtmlAttributeValueStyle.DoubleQuotes);
            await _tagHelperRunner.RunAsync(_tagHelperExecutionContext);
            await WriteTagHelperOutputAsync();
        }

        /// <summary>
        /// Finishes whichever tag the current context holds. If no helper replaced the content, the
        /// tag's own body runs to fill it. The tag is then written and its scope ends.
        /// </summary>
        private async Task WriteTagHelperOutputAsync()
        {
            // Skipping this step when content was already modified keeps the body from running a
            // second time.
            if (!_tagHelperExecutionContext.Output.IsContentModified)
            {
                await _tagHelperExecutionContext.SetOutputContentAsync();
            }
            Write(_tagHelperExecutionContext.Output);
            // End hands back the enclosing context, or none at the top level. The next Begin then
            // starts from a clean state.
            _tagHelperExecutionContext = ScopeManager.End();
        }

        /// <summary>
        /// RazorInject properties are set by the view activator before ExecuteAsync runs, so they
        /// are never null while the body executes.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        /// <summary>
        /// Html is the helper the Scripts section calls to write the anti-forgery token.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<object> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
