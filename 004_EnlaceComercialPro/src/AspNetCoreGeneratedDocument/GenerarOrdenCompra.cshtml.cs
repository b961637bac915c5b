/*
 * Renders a purchasing page for starting a new requisition or order, adapting to how it was
 * opened: the modal and componente query flags choose between a pop-up and a full page frame and
 * decide whether the page styles are written. Before the body is produced it stores the dialog's
 * title, base address, opener class and refresh-on-close flag in ViewData, where the frame
 * rendered afterwards can read them. It always writes an anti-forgery token. It then defines a
 * scripts section whose script element receives the request's nonce and a versioned source
 * address. The nonce is captured into a local while the body runs and is only read later, when the
 * frame renders that section.
 */
#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Compras_Views_GenerarOrdenCompra), @"mvc.1.0.view", @"/Modulos/Compras/Views/GenerarOrdenCompra.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;

    /// <summary>
    /// Ties this page class to its view path so the framework can locate it when the purchasing
    /// view is requested.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Compras/Views/GenerarOrdenCompra.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdate]
    internal sealed class Modulos_Compras_Views_GenerarOrdenCompra : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        /// <summary>
        /// Shared by every render because its name, value and quoting never change; the scripts
        /// section both assigns it to the script helper's Src and records it on the element.
        /// </summary>
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        #pragma warning disable 0169
        private string __tagHelperStringValueBuffer;
        #pragma warning restore 0169
        /// <summary>
        /// Holds the context of whichever tag helper element is being rendered; each Begin call
        /// replaces it and each End call restores the enclosing one.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
        /// <summary>
        /// One runner serves every tag helper element this page renders.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __backed__tagHelperScopeManager = null;
        /// <summary>
        /// Created on first use so pages without tag helpers never allocate it; it is bound to this
        /// page's writing-scope methods so child content is buffered into the current element
        /// rather than the response.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __tagHelperScopeManager
        {
            get
            {
                if (__backed__tagHelperScopeManager == null)
                {
                    __backed__tagHelperScopeManager = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager(StartTagHelperWritingScope, EndTagHelperWritingScope);
                }
                return __backed__tagHelperScopeManager;
            }
        }
        /// <summary>
        /// These hold the helper instances for the script element, created anew each time the
        /// scripts section renders.
        /// </summary>
        private global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper;
        private global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __SynoBex_TagHelpers_ScriptNonceTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;
        #pragma warning disable 1998
        /// <summary>
        /// Only the markup that follows the flag checks goes into the body; the styles and scripts
        /// sections run later, when the chosen frame asks for them.
        /// </summary>
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
            // A flag is on only when the query value is exactly "1"; a missing parameter, "true",
            // or a repeated parameter such as "1,1" all leave it off. For example, ?modal=1 sets
            // esModal, while ?modal=0 does not.
            var esModal = string.Equals(Context.Request.Query["modal"], "1", StringComparison.CurrentCulture);
            var esComponente = string.Equals(Context.Request.Query["componente"], "1", StringComparison.CurrentCulture);

            // Must be set before the body finishes, because the frame is chosen from Layout after
            // ExecuteAsync returns. A pop-up request gets _ModalLayout; every other request gets
            // _Layout.
            Layout = esModal ? "_ModalLayout" : "_Layout";

            // If the request carries no ScriptNonce item, or the item is not a string, the ??
            // fallback supplies the nonce. The local is captured by the scripts section lambda
            // below, so the value read here is the one that reaches the script tag.
            var cspNonce = Context.Items["ScriptNonce"] as string ?? "";
            // These entries go into ViewData, which the frame shares with this page, so they must
            // be set before the frame renders. The refresh flag is stored as a boolean, not as
            // text.
            ViewData["ModalPrimarioTitulo"] = "Folio: RQ-NUEVO | Usuario Solicitante: Administrador General.";
            ViewData["ModalPrimarioUrlBase"] = "~/Compras/GenerarOrdenCompra";
            ViewData["ModalPrimarioClase"] = "abiertor-GenerarOrdenCompra";
            ViewData["ModalPrimarioRefrescarAlCerrar"] = true;
            WriteLiteral("\r\n");
            // Defining the section, even with nothing in it, means the frame finds an estilos
            // section. The real styles are written into the body instead.
            DefineSection("estilos", async () => {
            }
            );
            // The style block is written only for a full-page visit. When either the modal flag or
            // the componente flag is on, the page is rendered without its own styles.
            if (!esModal && !esComponente)
            {
                WriteLiteral(@"  <style>
    /** PALETA DE COLORES SISTEMA UNIVERSAL (ESTILO MODAL AZUL PÚRPURA) */
    :root {
      --theme-modal-primary: #0b1387;
      --theme-modal-accent: #DE30F9;
      --theme-modal-bg: #ffffff;
      --theme-modal-text: #212529;
      --theme-modal-border: #e9ecef;
    }

    /* Clases de Contenedores Estructurales */
    .modulo-compras-pagina {
      font-size: 13px;
      background-color: #f8f9fa;
    }

    .modulo-compras-superior {
      background-color: var(--theme-modal-bg);
      border-bottom: 2px solid var(--theme-modal-primary);
      padding: 10px 15px;
      z-index: 1000;
    }

    .modulo-compras-cuerpo {
      padding: 20px;
      overflow-y: auto;
      background-color: #f4f7f6;
    }

    .modulo-compras-pie {
      background-color: var(--theme-modal-bg);
      border-top: 1px solid var(--theme-modal-border);
      padding: 10px;
      display: flex;
      justify-content: space-between;
      align-items: center;
    }

    /* AcordeÃ³n Sistema Universal */
    .accordion-button:not(.collapsed) {
        color: var(--theme-modal-primary);
        background-color: #edf2f9;
        box-shadow: none;
    }
    .accordion-button:focus {
        border-color: var(--theme-modal-primary);
        box-shadow: 0 0 0 0.25rem rgba(34, 113, 53, 0.25);
    }
    #hdrAccordionGeneral .accordion-button {
        border-left: 4px solid var(--theme-modal-primary);
    }
    .oc-sticky-acciones {
        position: sticky;
        top: 0;
        z-index: 20;
        background-color: var(--theme-modal-bg);
        border-bottom: 2px solid var(--theme-modal-primary);
        border-radius: 6px;
        box-shadow: 0 2px 10px rgba(0, 0, 0, 0.05);
        padding: 8px 12px;
        margin-bottom: 12px;
    }

    /* Toolbar Licitaciones Universal */
    .oc-grid-toolbar {
        flex-wrap: wrap;
        gap: .75rem;
    }

    .oc-toolbar-left {
        display: flex;
        flex-wrap: wrap;
        align-items: center;
        gap: .5rem;
    }

    .oc-show-entries-label {
        display: inline-flex;
        align-items: center;
        gap: .5rem;
        margin-bottom: 0;
        font-size: .9rem;
        color: #5a6475;
        font-weight: 600;
    }

    .oc-show-entries-label .oc-entries-select {
        max-width: 88px;
        min-width: 88px;
    }

    .oc-toolbar-search {
        width: 100%;
        max-width: 360px;
    }

    /* ---- FieldGroup profesional ---- */
    .oc-form .oc-fieldset {
        border: 1px solid rgba(48, 53, 61, 0.08);
        border-radius: 12px;
        padding: 12px 14px 16px;
        margin: 0 0 14px;
        background: #fff;
        box-shadow: 0 2px 10px rgba(0, 0, 0, 0.03);
    }
    .oc-form .oc-fieldset > .oc-fieldset-legend,
    .oc-form .oc-fieldset > legend {
        font-weight: 700;
        color: var(--theme-modal-primary);
        letter-spacing: .03em;
        text-transform: uppercase;
        font-size: 11px;
        padding: 0 .75rem;
        width: auto;
        margin: 0 0 0 -.5rem;
        float: left;
    }

    /* ---- Estilos específicos de tabla Orden de compra ---- */
    .oc-moneda-interactiva,
    .oc-proveedor-interactivo {
        text-decoration: none;
        cursor: pointer;
    }

    .accordion-header button {
      background-color: #E7F3EA;
      color: var(--theme-modal-primary);
      font-weight: bold;
    }

    .accordion-header button:not(.collapsed) {
      background-color: var(--theme-modal-primary);
      color: white;
    }

    .table-thead-custom th {
      background-color: var(--theme-modal-primary) !important;
      color: white !important;
      font-weight: 600;
      text-transform: uppercase;
      font-size: 0.8rem;
      letter-spacing: 0.5px;
      border-color: var(--theme-modal-primary);
    }

    .oc-panel-tabs-fijo {
      display: flex;
      flex-wrap: wrap;
      gap: 2px;
      border-bottom: 2px solid var(--theme-modal-primary);
      background: #e8f1ec;
      padding: 6px 8px 0;
      border-radius: 6px 6px 0 0;
    }

    .oc-panel-tab-btn {
      appearance: none;
      border: 1px solid #b9cdbc;
      border-bottom: none;
      background: #d4e4d8;
      color: var(--theme-modal-primary);
      font-size: 11px;
      font-weight: 700;
      text-transform: uppercase;
      padding: 6px 10px;
      border-radius: 6px 6px 0 0;
      cursor: pointer;
      line-height: 1.2;
      white-space: nowrap;
      max-width: 220px;
      overflow: hidden;
      text-overflow: ellipsis;
    }

    .oc-panel-tab-btn:hover {
      background: #c9dcd0;
    }

    .oc-panel-tab-btn.is-active {
      background: var(--theme-modal-primary);
      color: #fff;
      border-color: var(--theme-modal-primary);
    }

    .oc-tooltip,
    .oc-card-panel,
    .oc-table-wrap {
      max-height: min(50vh, 46rem);
      overflow: auto;
      border: 1px solid #cfd8dc;
      border-radius: 6px;
      background: #fff;
    }

    /* Tooltip Sistema Universal */
    .tooltip.oc-excel-tt {
        --bs-tooltip-bg: #fffbe6;
        --bs-tooltip-color: #000;
        --theme-border-muted: #e4e7ec;
    }
    .tooltip.oc-excel-tt .tooltip-inner,
    .tooltip.oc-excel-tt .row {
        box-shadow: 0 6px 18px rgba(0, 0, 0, .12);
        border: 1px solid var(--theme-border-muted);
        border-radius: 8px;
    }

    a.oc-tiene-tooltip-row {
        color: var(--theme-modal-accent);
        text-decoration: underline;
        font-weight: 700;
        cursor: pointer;
    }

    .panel-ocultar-dinamico {
        display: none;
    }

    .panel-mostrar-dinamico {
        display: block;
    }
    /* Pill requisicion en modal */
    .oc-pill-requisicion { background: var(--theme-modal-primary); color: #fff; border-radius: 32px; padding: 6px 14px; font-weight: 800; }
  </style>
");
            }
            // Written in every mode, including pop-up and component use, so any form posted from
            // this page has the anti-forgery hidden field available.
            Write(Html.AntiForgeryToken());
            // The body of this lambda runs only when the frame renders the scripts section; the
            // tag helper fields and the scope manager are used from inside it.
            DefineSection("scripts", async () => {
                WriteLiteral("\r\n");
                // Opens a helper scope for a script element that has an empty body. The string
                // argument identifies this element and is passed through unchanged.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "4a5563c2dbf730f71c0d31702292bb6773cc27c35f3b1bc26ceffbfd5e022749", async() => {
                }
                );
                // Three helpers are attached to the same element: URL resolution, the nonce helper
                // and the framework's script helper. All three run against one shared output.
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __SynoBex_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__SynoBex_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                // The Src property is assigned and the attribute is also recorded, so the helpers
                // see the property value and the output keeps the attribute.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_0.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_0);
                // With AppendVersion on, the script helper adds a version query value derived from
                // the file to the source address, so browsers fetch a fresh copy when the file
                // changes.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                // Builds the nonce attribute from exactly one value part, the captured cspNonce.
                // The numeric arguments are passed through unchanged.
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                AddHtmlAttributeValue("", 123, cspNonce, 123, 8, false);
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                // Runs every attached helper against the element, letting them rewrite its
                // attributes and content before anything is written.
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                // If no helper replaced the element's content, the empty child content declared at
                // Begin is rendered into the output instead.
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                // Sends the finished script element into the section's output.
                Write(__tagHelperExecutionContext.Output);
                // Closes the element's scope and restores the previous execution context; any
                // later element would need a new Begin.
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n");
            }
            );
        }
        #pragma warning restore 1998
        /// <summary>
        /// These properties are filled in by the framework when the page is activated, before
        /// ExecuteAsync runs. Html must be present for the anti-forgery token call in the body.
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
