/*
 * Renders the supplier price-list purchasing page: a catalog search box, supplier and list
 * selectors, a cart filter, a paged product grid, and three modals for sharing or importing a
 * list, preparing a purchase order and reviewing authorization requests. ExecuteAsync sets the
 * shared layout, reads a per-request nonce from HttpContext.Items, fills ViewData, then writes
 * static markup, an antiforgery token and a JSON block of /Api/Compras endpoint paths. Styles and
 * Scripts are registered as named sections, so their bodies run only when the layout renders them.
 * The Scripts section emits two script tags through tag helpers, always in the same order, reusing
 * one scope manager and the same helper fields for each tag. The server writes only empty
 * placeholders such as rows, selects and status texts, and puts no catalog data into the page.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Compras_Views_ListaPreciosProveedor), @"mvc.1.0.view", @"/Modulos/Compras/Views/preciosProveedorApp.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line hidden
    using System;
    using System.Text.Encodings.Web;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Razor;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.Razor.TagHelpers;
    using Microsoft.AspNetCore.Mvc.TagHelpers;
    using Microsoft.AspNetCore.Razor.Runtime.TagHelpers;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    using EnlaceComercialPro.TagHelpers;
    /// <summary>
    /// Registers the view under its application-relative path, which is the key used to match it to
    /// the view name requested by the controller.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Compras/Views/ListaPreciosProveedor.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Modulos_Compras_Views_ListaPreciosProveedor : Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        /// <summary>
        /// Static and immutable, so one instance of this src attribute is shared by every render of
        /// the page. It feeds the first script tag in the Scripts section.
        /// </summary>
        private static readonly Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/Modulos/Compras/js/compras-controller.js", Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        /// <summary>
        /// Same pattern for the second script. The page writes it after the first, so it runs after
        /// compras-controller.js.
        /// </summary>
        private static readonly Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_1 = new Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/Modulos/Compras/js/lista-precios-proveedor.js", Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        #line hidden
        #pragma warning disable 0169
        /// <summary>
        /// Holds the context of the tag currently being processed. It is replaced by each Begin/End
        /// pair in the Scripts section.
        /// </summary>
        private Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
        #pragma warning restore 0169
        private string __tagHelperStringValueBuffer;
        /// <summary>
        /// Runs every tag helper added to an execution context, in the order they were added.
        /// </summary>
        private Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
        private Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __backed__tagHelperScopeManager = null;
        /// <summary>
        /// Created lazily on first access and bound to this page's writing-scope methods. Begin
        /// pushes a context for a new tag and End pops it, restoring the previous one. It is only
        /// used inside the Scripts section.
        /// </summary>
        private Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __tagHelperScopeManager
        {
            get
            {
                if (__backed__tagHelperScopeManager == null)
                {
                    __backed__tagHelperScopeManager = new Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager(StartTagHelperWritingScope, EndTagHelperWritingScope);
                }
                return __backed__tagHelperScopeManager;
            }
        }
        /// <summary>
        /// These three helper fields are overwritten for each script tag. Each holds the instance
        /// for the current tag only and nothing carries over between tags.
        /// </summary>
        private Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper;
        private EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
        private Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;
        #pragma warning disable 1998
        /// <summary>
        /// Sets up the page and writes the body in document order. The two DefineSection calls only
        /// register delegates, and the layout invokes them later. Because of that, the Scripts
        /// delegate captures cspNonce and reads it at section render time, not here.
        /// </summary>
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
    // The body and any sections defined below are placed into this shared layout. If the layout
    // never renders a section defined here, ASP.NET Core fails the request at render time.
    Layout = "~/Views/Shared/_Layout.cshtml";
    // The `as string` cast yields null when the item is missing or not a string, and the fallback
    // then makes cspNonce an empty string, so later code never handles null. The value is only
    // passed to the second script tag.
    var cspNonce = Context.Items["CspNonce"] as string ?? "";

    // ViewData is shared with the layout for this request, so these entries are there for the
    // layout to read.
    ViewData["PageTitle"] = "Lista de Precios";
    ViewData["ActiveNavGroup"] = "compras";
    ViewData["ActiveModule"] = "lista_precios_proveedor";
    ViewData["ShowPageHeader"] = true;

            WriteLiteral("\r\n");
            // The Styles section holds page-only CSS. Grid headers and cells stay on one line,
            // except the description column, which wraps at a minimum width of 320px. The numeric
            // columns are right-aligned.
            DefineSection("Styles", async() => {
                WriteLiteral("\r\n    <style>\r\n        .alsatro-catalogo-table th, .alsatro-catalogo-table td { white-space: nowrap; }\r\n        .alsatro-grid-col-descripcion { min-width: 320px; white-space: normal !important; }\r\n        .alsatro-grid-col-compras, .alsatro-grid-col-costo, .alsatro-grid-col-iva, .alsatro-grid-col-cantidad { text-align: end; }\r\n");
                WriteLiteral("        .alsatro-compartir-modal-dialog { max-width: 1200px; }\r\n    </style>\r\n");
            }
            );
                // WriteLiteral sends the markup unencoded. The search input, the supplier and list
                // selects, and the summary texts start empty or with fixed prompts and carry no
                // server data.
                WriteLiteral(@"
    <div class=""card border-0 shadow-sm mb-3"">
        <div class=""card-body p-3"">
            <div class=""d-flex justify-content-between align-items-center mb-3"">
                <div class=""fw-semibold text-muted small"">Vista de catálogo/proveedor y seguimiento del flujo de autorización</div>
                <span class=""badge text-bg-light border"">Catálogo alsatro</span>
            </div>
            <div class=""input-group mb-3"">
                <span class=""input-group-text bg-white""><i class=""bi bi-search""></i></span>
                <input id=""alsaTroBuscar"" type=""search"" class=""form-control"" placeholder=""Buscar descripción o código ALSATRO (Enter)"" autocomplete=""off"" />
                <button id=""alsaTroBuscarBtn"" class=""btn btn-primary"" type=""button"">Buscar</button>
            </div>
            <div class=""row g-3 align-items-end"">
                <div class=""col-md-6"">
                    <label for=""alsaTroProveedor"" class=""form-label"">Proveedor</label>
                    <select id=""alsaTroProveedor"" class=""form-select""></select>
                </div>
                <div class=""col-md-6"">
                    <label for=""alsaTroListaMaestra"" clas");
                // The literal markup is split into consecutive chunks whose boundaries can fall
                // inside an attribute name, as in "clas" followed by "s=". Read and edit the
                // chunks as one continuous stream.
                WriteLiteral(@"s=""form-label"">Lista</label>
                    <select id=""alsaTroListaMaestra"" class=""form-select""></select>
                </div>
                <div class=""col-md-12"">
                    <label for=""alsaTroCarritoSearch"" class=""form-label"">Carrito</label>
                    <input id=""alsaTroCarritoSearch"" type=""search"" class=""form-control"" placeholder=""Buscar descripción o código ALSATRO en el carrito..."" autocomplete=""off"" />
                </div>
                <div class=""col-12""><small id=""alsaTroResumenTexto"" class=""text-muted"">Selecciona proveedor para iniciar.</small></div>
            </div>
            <div class=""mt-3"">
                <div id=""alsaTroGridResumenMeta"" class=""d-flex justify-content-between align-items-center flex-wrap gap-2 mb-2"">
                    <small id=""alsaTroResultadosTexto"" class=""text-muted"">0 resultados</small>
                    <small id=""alsaTroGridRangoTexto"" class=""text-muted"">0 de 0</small>
                </div>
                <div class=""table-responsive border rounded bg-body"">
                    <table id=""alsaTroCatalogoTable"" class=""table table-sm align-middle mb-0 alsatro-catalogo-table"">
           ");
                // The grid header has seven columns, and the placeholder row uses colspan 7 so its
                // message spans the whole table.
                WriteLiteral(@"             <thead class=""table-light"">
                            <tr>
                                <th class=""alsatro-grid-col-estatus"" title=""Estatus"">Estatus</th>
                                <th class=""alsatro-grid-col-son"">Código ALSATRO</th>
                                <th class=""alsatro-grid-col-descripcion"">Descripción</th>
                                <th class=""alsatro-grid-col-compras"" title=""Compras (último mes)"">Compras (último mes)</th>
                                <th class=""alsatro-grid-col-costo"">Costo</th>
                                <th class=""alsatro-grid-col-iva"">Monto Iva</th>
                                <th class=""alsatro-grid-col-cantidad"">Cantidad</th>
                            </tr>
                        </thead>
                        <tbody>
                            <tr>
                                <td colspan=""7"" class=""text-center text-muted"">Selecciona proveedor para ver lista base.</td>
                            </tr>
                        </tbody>
  ");
                // The page-size select offers 50, 100 or 200 rows, with 100 preselected. The
                // paging text starts at zero rows.
                WriteLiteral(@"                  </table>
                </div>
                <div id=""alsaTroGridFooterMeta"" class=""d-flex justify-content-between align-items-center flex-wrap gap-2 mt-2"">
                    <div class=""d-flex align-items-center gap-2"">
                        <small class=""text-muted"">Filas</small>
                        <select id=""alsaTroPageSize"" class=""form-select form-select-sm alsatro-page-size"" style=""width: 92px;"">
                            <option value=""50"">50</option>
                            <option value=""100"" selected>100</option>
                            <option value=""200"">200</option>
                        </select>
                    </div>
                    <small id=""alsaTroPaginacionTexto"" class=""text-muted"">Mostrando 0 al 0 de 0 filas</small>
                </div>
            </div>
        </div>
    </div>

    <div class=""modal fade"" id=""alsaTroCompartirListaModal"" tabindex=""-1"" aria-labelledby=""alsaTroCompartirListaModal");
                // The share modal takes a link to import and lists the selected products. Its
                // status text says the link must carry a texto or share_link parameter.
                WriteLiteral(@"Label"" aria-hidden=""true"">
        <div class=""modal-dialog modal-xl modal-dialog-scrollable alsatro-compartir-modal-dialog"">
            <div class=""modal-content shadow"">
                <div class=""modal-header text-bg-light"">
                    <h5 class=""modal-title"" id=""alsaTroCompartirListaModalLabel"">Compartir lista</h5>
                    <button type=""button"" class=""btn-close"" data-bs-dismiss=""modal"" aria-label=""Close""></button>
                </div>
                <div class=""modal-body"">
                    <div class=""row g-3 align-items-end mb-3"">
                        <div class=""col-md-8"">
                            <label for=""alsaTroImportListaLink"" class=""form-label"">Link de lista compartida</label>
                            <input id=""alsaTroImportListaLink"" type=""url"" class=""form-control"" placeholder=""https://wa.me/?text=..."" />
                        </div>
                        <div class=""col-md-4 d-grid"">
                            <button id=""alsaTroImportListaBtn"" clas");
                WriteLiteral(@"s=""btn btn-primary"" type=""button"">Importar y cargar</button>
                        </div>
                        <div class=""col-12"">
                            <small id=""alsaTroImportListaEstado"" class=""text-muted"">El link debe incluir parámetro texto (o share_link).</small>
                        </div>
                    </div>
                    <div class=""table-responsive"">
                        <table class=""table table-sm align-middle"">
                            <thead>
                                <tr>
                                    <th>Código ALSATRO</th>
                                    <th style=""min-width: 320px;"">Descripción</th>
                                    <th class=""text-end"">Costo Unitario</th>
                                    <th class=""text-end"">% IVA</th>
                                    <th class=""text-end"">Cantidad</th>
               ");
                // This tbody has its own id, separate from the purchase-order modal's tbody, so
                // both tables can be filled independently.
                WriteLiteral(@"                 </tr>
                            </thead>
                            <tbody id=""alsaTroPostConfirmacionBodyCompartir"">
                                <tr>
                                    <td colspan=""6"" class=""text-center text-muted"">No hay productos seleccionados.</td>
                                </tr>
                            </tbody>
                        </table>
                    </div>
                </div>
                <div class=""modal-footer d-flex justify-content-between align-items-center gap-2"">
                    <small id=""alsaTroCompartirListaTexto"" class=""text-muted me-auto"">Sin productos seleccionados.</small>
                    <div class=""d-flex gap-2"">
                        <button type=""button"" class=""btn btn-outline-secondary"" data-bs-dismiss=""modal"">Cerrar</button>
                        <button id=""alsaTroGenerarLinkListaBtn"" type=""button"" class=""btn btn-outline-primary");
                // The generate-link and save-list buttons start hidden through the d-none class
                // and are not visible until that class is removed.
                WriteLiteral(" d-none\">Generar link de lista</button>\r\n                        <button id=\"alsaTroIrTablaSeleccionBtn\" type=\"button\" class=\"btn btn-primary d-none\">Guardar Lista</button>\r\n                    </div>\r\n                </div>\r\n            </div>\r\n        </div>\r\n    </div>\r\n\r\n    <div class=\"modal fade\" id=\"alsaTroOrdenCompraModal\" tabindex=\"-1\" aria-labelledby=\"alsaTroOrdenCompraModalLabel\" aria-hidden=\"true\">\r\n        <div class=\"modal-dialog modal-xl modal-dialog-scrollable\">\r\n            <div class=\"modal-content shadow\">\r\n                <div class=\"modal-header text-bg-light\">\r\n                    <h5 class=\"modal-title\" id=\"alsaTroOrdenCompraModalLabel\">Orden de compra</h5>\r\n                    <button type=\"button\" class=\"btn-close\" data-bs-dismiss=\"modal\" aria-label=\"Close\"></button>\r\n                </div>\r\n                <div class=\"modal-body\">\r\n                    <div class=\"row g-3 align-items-end mb-3\">\r\n                        <div class=\"col-md-4\">\r\n                            <label for=\"alsaTroOcProveedorNombre\" class=\"form-la");
                // The purchase-order header fields (supplier, ListaId and selected product count)
                // are readonly, so the user cannot type into them.
                WriteLiteral(@"bel"">Proveedor</label>
                            <input id=""alsaTroOcProveedorNombre"" type=""text"" class=""form-control"" readonly />
                        </div>
                        <div class=""col-md-4"">
                            <label for=""alsaTroOcListaId"" class=""form-label"">ListaId</label>
                            <input id=""alsaTroOcListaId"" type=""text"" class=""form-control"" readonly />
                        </div>
                        <div class=""col-md-4"">
                            <label for=""alsaTroOcProductosSeleccionados"" class=""form-label"">Productos seleccionados</label>
                            <input id=""alsaTroOcProductosSeleccionados"" type=""text"" class=""form-control"" readonly />
                        </div>
                    </div>
                    <div class=""table-responsive"">
                        <table class=""table table-sm align-middle"">
                            <thead>
                                <tr>
      ");
                // The order table has five columns, and its loading row uses colspan 5 to span all
                // of them.
                WriteLiteral(@"                              <th>Código ALSATRO</th>
                                    <th style=""min-width: 320px;"">Descripción</th>
                                    <th class=""text-end"">Costo Unitario</th>
                                    <th class=""text-end"">% IVA</th>
                                    <th class=""text-end"">Cantidad</th>
                                </tr>
                            </thead>
                            <tbody id=""alsaTroPostConfirmacionBody"">
                                <tr>
                                    <td colspan=""5"" class=""text-center text-muted"">Cargando productos...</td>
                                </tr>
                            </tbody>
                        </table>
                    </div>
                </div>
                <div class=""modal-footer"">
                    <button type=""button"" class=""btn btn-outline-secondary"" data-bs-dismiss=""modal"">Cerrar</button>
                    <button");
                // Cerrar dismisses the modal through Bootstrap's data-bs-dismiss attribute. The
                // generate-order button has no markup-level action and only carries its id.
                WriteLiteral(@" id=""alsaTroGenerarOrdenBtn"" type=""button"" class=""btn btn-primary"">Generar orden de compra</button>
                </div>
            </div>
        </div>
    </div>
");
                WriteLiteral("    <input type=\"hidden\" id=\"alsaTroIframeNonce\"\r\n           data-alsatro-nonce=\"dataAlsaTroNonce\" />\r\n");
                // The authorization modal starts with the empty-state alert shown and an empty
                // list-group container for requests.
                WriteLiteral(@"    <div class=""modal fade"" id=""alsaTroAutorizacionModal"" tabindex=""-1"" aria-labelledby=""alsaTroAutorizacionModalLabel"" aria-hidden=""true"">
        <div class=""modal-dialog modal-lg modal-dialog-scrollable"">
            <div class=""modal-content shadow"">
                <div class=""modal-header text-bg-light"">
                    <h5 class=""modal-title"" id=""alsaTroAutorizacionModalLabel"">Solicitudes de autorización</h5>
                    <button type=""button"" class=""btn-close"" data-bs-dismiss=""modal"" aria-label=""Close""></button>
                </div>
                <div class=""modal-body"">
                    <div class=""d-flex justify-content-end mb-3"">
                        <button id=""alsaTroMarcarLeidasBtn"" type=""button"" class=""btn btn-outline-primary btn-sm"">Marcar como leídas</button>
                    </div>
                    <div id=""alsaTroAutorizacionVacia"" class=""alert alert-light border mb-0"">No hay solicitudes recientes.</div>
                    <di");
                WriteLiteral("v id=\"alsaTroAutorizacionLista\" class=\"list-group\"></div>\r\n                </div>\r\n            </div>\r\n        </div>\r\n    </div>\r\n\r\n");
            // Emits a hidden request-verification token field. Write passes it through unencoded
            // because it is HTML content. The token is placed here once for the whole page.
            Write(Html.AntiForgeryToken());
                // Because its type is application/json, the browser does not run this block as
                // script. It maps fixed key names to /Api/Compras paths, and the paths are written
                // as literal root-relative strings, not resolved through Url.
                WriteLiteral(@"    <script type=""application/json"" id=""alsaTroDocsConfig"">
        {
            ""tProveedoresUrl"": ""/Api/Compras/ConsultarTProveedores"",
            ""verListasBase"": ""/Api/Compras/AlsaTroVerListasBase"",
            ""verListasMaestra"": ""/Api/Compras/AlsaTroVerListasMaestra"",
            ""obtenerPdf"": ""/Api/Compras/AlsaTroObtenerPdf"",
            ""consultarCatalogo"": ""/Api/Compras/AlsaTroConsultarCatalogo"",
            ""guardarDatosOperador"": ""/Api/Compras/AlsaTroGuardarDatosOperador"",
            ""actualizarCatalogoBase"": ""/Api/Compras/AlsaTroActualizarCatalogoBase"",
            ""actualizarCatalogoMaestra"": ""/Api/Compras/AlsaTroActualizarCatalogoMaestra"",
            ""actualizarCatalogoMaestraMasivo"": ""/Api/Compras/AlsaTroActualizarCatalogoMaestraMasivo"",
            ""consultarImpactoListasMaestras"": ""/Api/Compras/AlsaTroConsultarImpactoListasMaestras"",
            ""sincronizarListasMaestras"": ""/Api/Compras/AlsaTroSincronizarListasMaestrasPorSon"",
            """);
                WriteLiteral(@"obtenerAutorizaciones"": ""/Api/Compras/AlsaTroObtenerAutorizacionesListaProveedor"",
            ""marcarAutorizacionesLeidas"": ""/Api/Compras/AlsaTroMarcarAutorizacionesLeidas"",
            ""generarLinkListaCompartida"": ""/Api/Compras/AlsaTroGenerarLinkListaCompartida"",
            ""importarListaCompartida"": ""/Api/Compras/AlsaTroImportarListaCompartida""
        }
    </script>
");
            // The Scripts section body runs when the layout renders it. Each script tag follows
            // the same steps: begin a scope, attach the helpers, set attributes, run them, write
            // the output, then end the scope.
            DefineSection("Scripts", async () => {
                WriteLiteral("\r\n");
                // Opens a script tag with an empty body. The string argument is an identifier for
                // this tag and must differ from the one used for the second tag.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "a2d32466f65b61f57ac1f1f481cb4fa9bc2e8bfaea85af8d33b515a516b2c9dc36", async() => {
                }
                );
                // UrlResolutionTagHelper resolves the leading tilde in src against the
                // application's base path.
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                // The project's ScriptNonceTagHelper is attached to this tag as well, after URL
                // resolution and before ScriptTagHelper.
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
// The value is set on the helper and also recorded as an attribute on the context, so the output
// element starts out carrying src.
__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_0.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_0);
// With AppendVersion true, ScriptTagHelper adds a version query parameter built from the file's
// contents, so a changed file gets a new URL and cached copies are not reused.
__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                // If no helper replaced the content, SetOutputContentAsync runs the empty child
                // delegate, leaving the script element with no body.
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                // Ending the scope pops this context and restores the outer one. That is what
                // makes it possible to reuse the context and helper fields for the next tag.
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n");
                // The second tag follows the same steps with lista-precios-proveedor.js and a
                // different tag identifier.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "a2d32466f65b61f57ac1f1f481cb4fa9bc2e8bfaea85af8d33b515a516b2c9dc40795", async() => {
                }
                );
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_1.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_1);
__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                // Unlike the first tag, this one also adds an asp-add-nonce attribute whose single
                // value is cspNonce, as captured when ExecuteAsync began.
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "asp-add-nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                AddHtmlAttributeValue("", 7550, cspNonce, 7550, 9, false);
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                // The helpers run after asp-add-nonce has been added, so they see all three
                // attributes when they produce the output.
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                // Popping this scope returns the context to the state it had before the Scripts
                // section began.
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n");
            }
            );
        }
        #pragma warning restore 1998
        /// <summary>
        /// Properties marked with RazorInject are filled by the view activator before ExecuteAsync
        /// runs. Their setters are private, so the page never reassigns them.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; }
        /// <summary>
        /// Html supplies AntiForgeryToken for the body, and its model type is dynamic to match the
        /// page.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; }
    }
}
#pragma warning restore 1591
