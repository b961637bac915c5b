/*
 * Renders the FIT import page inside "_Layout". It sets the title and navigation markers, fills
 * the Header section with a banner, and writes an upload card whose Alpine state tracks the chosen
 * file and an uploading flag. It also writes an anti-forgery token and fills the Scripts section
 * with a script element for importar-fit.js carrying the request's CSP nonce. ExecuteAsync does
 * all the writing; the tag helper fields and the lazily built scope manager serve only that one
 * script element.
 */
#pragma warning disable 1591
#pragma warning disable 1998
#pragma warning disable 0168
#pragma warning disable 0219
#pragma warning disable 8019
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Nomina_Views_ImportarFit_Index), @"mvc.1.0.view", @"/Modulos/Nomina/Views/ImportarFit/Index.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Razor;
    using Microsoft.AspNetCore.Mvc.Razor.Internal;
    using Microsoft.AspNetCore.Mvc.Razor.TagHelpers;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.TagHelpers;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    using Microsoft.AspNetCore.Razor.Hosting;
    using Microsoft.AspNetCore.Razor.Runtime.TagHelpers;
    using Microsoft.AspNetCore.Razor.TagHelpers;

    [RazorCompiledItemMetadata("Identifier", "/Modulos/Nomina/Views/ImportarFit/Index.cshtml")]
    [System.Runtime.CompilerServices.CreateNewOnMetadataUpdate]
    internal sealed class Modulos_Nomina_Views_ImportarFit_Index : RazorPage<object>
    {
        /// <summary>
        /// Created once and shared by every render; its "~" root-relative path is handed to the tag
        /// helpers instead of being written as is.
        /// </summary>
        private static readonly TagHelperAttribute __tagHelperAttribute_0 =
            new TagHelperAttribute("src", "~/js/importar-fit.js", HtmlAttributeValueStyle.DoubleQuotes);

        /// <summary>
        /// Points at the element currently being processed; Begin and End on the scope manager
        /// reassign it, so it is only meaningful between those two calls.
        /// </summary>
        private TagHelperExecutionContext __tagHelperExecutionContext;
        private string __tagHelperStringValueBuffer;
        private TagHelperScopeManager __backed__tagHelperScopeManager;
        private UrlResolutionTagHelper __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper;
        private EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
        private ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;
        private TagHelperRunner __tagHelperRunner = new TagHelperRunner();

        /// <summary>
        /// Built on first use so that it binds to this page instance's StartTagHelperWritingScope
        /// and EndTagHelperWritingScope methods.
        /// </summary>
        private TagHelperScopeManager __tagHelperScopeManager
        {
            get
            {
                if (__backed__tagHelperScopeManager == null)
                {
                    __backed__tagHelperScopeManager = new TagHelperScopeManager(StartTagHelperWritingScope, EndTagHelperWritingScope);
                }
                return __backed__tagHelperScopeManager;
            }
        }

        public override async Task ExecuteAsync()
        {
            Layout = "_Layout";

            // A missing or non-string "CspNonce" entry yields an empty value instead of null, so
            // the nonce attribute below is always written.
            var cspNonce = Context.Items["CspNonce"] as string ?? "";

            ViewData["Title"] = "Importar actividades FIT";
            // Set before any output because the layout renders after this body and can then read
            // these values.
            ViewData["ActiveSection"] = "nomina";
            ViewData["ActivePage"] = "nomina/importar_fit";

            WriteLiteral("\r\n");
            // Only registers a callback; its markup is produced when the layout renders the
            // "Header" section, not at this point.
            DefineSection("Header", async () => {
                WriteLiteral(@"<div data-tmp-refactor-layout=""header"">
    <div class=""page-hero np-card module-banner"">
        <div class=""flex items-center gap-4"">
            <div class=""page-hero-icon-box shrink-0"">
                <span class=""material-symbols-outlined"">cloud_upload</span>
            </div>

            <div class=""flex-1 min-w-0"">
                <div class=""text-[20px] font-semibold text-[#1f2430] flex items-center gap-2.5"">
                    Importar actividades FIT
                </div>

                <div class=""text-[13px] leading-snug text-[#555] mt-0.5"">
                    Carga archivos .FIT de Garmin y procesa las métricas del deportista
                </div>
            </div>
        </div>
    </div>
</div>
");
            });
            // Alpine scope for the whole card: selectedFile starts null and uploading false, and
            // both drive the button state further down.
            WriteLiteral(@"<div class=""my-3""
     x-data=""{ uploading: false, selectedFile: null }"">
    <p class=""text-sm text-np-text-secondary mb-4"">
        Importá archivos .FIT de Garmin (<code>TYPE_ACTIVITY</code>) y procesá las
        métricas del deportista con su ponderación por zona. Los datos se muestran
        temporalmente en pantalla.
    </p>

");
            // On change, selectedFile takes only the first picked file; accept=".fit" merely
            // filters the browser's picker, and x-ref exposes the input to Alpine code in this
            // scope.
            WriteLiteral(@"    <div class=""np-card p-6 mb-6"">
        <label class=""block np-label mb-2"">Archivo FIT *</label>
        <div class=""flex items-center gap-3 flex-wrap"">
            <input type=""file"" id=""fitFile"" name=""archivo"" accept="".fit""
                   class=""np-input flex-1""
                   x-ref=""fitFile""
                   @change=""selectedFile = $event.target.files[0]"" />
        </div>
        <div class=""text-xs text-np-text-muted mt-2"">
            Solo .fit. Tamaño máximo permitido — el servidor puede imponer su propio límite.
        </div>
");
            // type="button" keeps the button from submitting a form; it stays disabled until a
            // file is chosen and while uploading is true, and the x-show pair swaps its label.
            WriteLiteral(@"
        <div class=""mt-6 flex items-center gap-3"">
            <button type=""button""
                    class=""np-btn np-btn--primary np-btn--lg""
                    :disabled=""!selectedFile || uploading"">
                <span class=""material-symbols-outlined"" :class=""uploading ? 'pulse-animation' : ''"">upload_file</span>
                <span x-show=""!uploading"">Procesar archivo FIT</span>
                <span x-show=""uploading"">Procesando...</span>
            </button>
            <p class=""np-field-hint text-[12px]"">
                El servidor lee el archivo y muestra las métricas en esta misma página.
            </p>
        </div>
");
            WriteLiteral("    </div>\r\n    ");
            // Writes the token as a hidden input inside the Alpine scope, so page script can read
            // it from the DOM.
            Write(Html.AntiForgeryToken());
            WriteLiteral("\r\n</div>\r\n");
            DefineSection("Scripts", async () => {
                WriteLiteral("\r\n");
                // Opens a scope for a script element whose body callback is empty; the string
                // identifies this element among the page's tag helpers.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", TagMode.StartTagAndEndTag, "importar-fit-script", async () => {
                });
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                // The same value is assigned to the helper and also registered as an attribute, so
                // src stays in the output as an attribute as well.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_0.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_0);
                // Appends a content-hash query string to the script URL, so a changed file gets a
                // new URL.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, HtmlAttributeValueStyle.DoubleQuotes);
                // The nonce attribute has a single part, the cspNonce value; passing false makes
                // it written encoded rather than as a literal.
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, HtmlAttributeValueStyle.DoubleQuotes);
                AddHtmlAttributeValue("", 0, cspNonce, 0, 0, false);
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                // Runs the URL resolution, nonce and script helpers in the order they were added.
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                // Only when no helper supplied content does the empty body callback run to fill
                // the element.
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                // Closes the scope and restores the outer context, which must happen after the
                // element has been written.
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n");
            });
        }

        /// <summary>
        /// Injected by the view engine before ExecuteAsync runs; Html is the one this page uses.
        /// </summary>
        [RazorInject]
        public IModelExpressionProvider ModelExpressionProvider { get; private set; }

        [RazorInject]
        public IUrlHelper Url { get; private set; }

        [RazorInject]
        public IViewComponentHelper Component { get; private set; }

        [RazorInject]
        public IJsonHelper Json { get; private set; }

        [RazorInject]
        public IHtmlHelper<object> Html { get; private set; }
    }
}
#pragma warning restore 1591
