/*
 * Renders the purchasing requisition feed page inside the shared "_Layout". ExecuteAsync first
 * reads the request's CSP nonce and the user's roles into locals. It then registers a Styles
 * section and a Scripts section, and writes the body: an anti-forgery token, a search box, a
 * section with an authorize button shown only to the admin and purchasing roles, and a second
 * section holding a skeleton placeholder. The section delegates run later, when the layout renders
 * them, and they read the locals captured here. The Scripts section builds one script tag through
 * three tag helpers, and this is where the nonce is attached.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Compras_Views_Recetario), @"mvc.1.0.view", @"/Modulos/Compras/Views/recetarioApp.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    [Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Compras/Views/Recetario.cshtml")]
    [System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable restore
    internal sealed class Modulos_Compras_Views_Recetario : Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    #nullable disable
    {
        /// <summary>
        /// Static, so every render shares one instance. Its value becomes ScriptTagHelper.Src, and
        /// the same object is added to the tag's attribute list so the src attribute is also
        /// emitted. The "~/" prefix means the path is resolved against the application base path
        /// rather than used as written.
        /// </summary>
        private static readonly Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/js/compras/recetario.js", Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        #line hidden
        #pragma warning disable 0169
        private string __tagHelperStringValueBuffer;
        #pragma warning restore 0169
        /// <summary>
        /// Holds the helpers, attributes and output of the tag being built. It is assigned by
        /// __tagHelperScopeManager.Begin and reassigned by End, so every Begin must be matched by
        /// an End or later tags would reuse the wrong context.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
        /// <summary>
        /// Runs every helper added to the current context and fills in the context's Output.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __backed__tagHelperScopeManager = null;
        /// <summary>
        /// Created on first use and bound to StartTagHelperWritingScope and
        /// EndTagHelperWritingScope, so a tag's child content is buffered apart from the page
        /// output while the tag is processed.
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
        /// These three fields are replaced with fresh instances from CreateTagHelper each time the
        /// Scripts section runs, so no state carries over between renders.
        /// </summary>
        private global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper;
        private global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;
        #pragma warning disable 1998
        public override async System.Threading.Tasks.Task ExecuteAsync()
        {
            // The body and both sections written below appear only where "_Layout" places them;
            // the view engine finds the layout by this name.
            this.Layout =
#nullable restore
#line 3 "Modulos/Compras/Views/Recetario.cshtml"
            "_Layout"

#line default
#line hidden
#nullable disable
            ;
            // Reads the nonce that earlier request code stored in HttpContext.Items under
            // "CspNonce". A missing entry or a non-string value falls back to "", so the Scripts
            // section never receives null.
            var cspNonce =
#nullable restore
#line 1 "Modulos/Compras/Views/Recetario.cshtml"
      Context.Items["CspNonce"] as string ?? ""

#line default
#line hidden
#nullable disable
            ;
            // These ViewData entries are only written here and never read back by this page, so
            // they exist for whatever renders later in the same request, such as the layout.
            ViewData["Title"] =
#nullable restore
#line 4 "Modulos/Compras/Views/Recetario.cshtml"
                      "Recetario Entregas (Feed)"

#line default
#line hidden
#nullable disable
            ;
            ViewData["Subtitle"] =
#nullable restore
#line 5 "Modulos/Compras/Views/Recetario.cshtml"
                         "Catálogo de Requisiciones Aprobadas"

#line default
#line hidden
#nullable disable
            ;
            ViewData["Header"] =
#nullable restore
#line 6 "Modulos/Compras/Views/Recetario.cshtml"
                     "Recetario de Compras"

#line default
#line hidden
#nullable disable
            ;
            ViewData["CompactHeader"] = 
#nullable restore
#line 7 "Modulos/Compras/Views/Recetario.cshtml"
                            true

#line default
#line hidden
#nullable disable
            ;
            // True if the user holds any of the three roles; the checks use the exact role
            // strings, so both "Administradores" and "Administrador" are accepted. The flag only
            // decides whether the authorize button markup is written.
            var isAdmin =
#nullable restore
#line 8 "Modulos/Compras/Views/Recetario.cshtml"
               User.IsInRole("Administradores") || User.IsInRole("Administrador") || User.IsInRole("Compras")

#line default
#line hidden
#nullable disable
            ;
            WriteLiteral("\r\n");
            // Registers the delegate under the name "Styles"; it writes nothing until the layout
            // renders that section. If the layout never renders a section defined here, Razor
            // throws at render time.
            DefineSection("Styles", async() => {
                // The stylesheet is written in several back-to-back pieces that split in the
                // middle of words ("color:" / " rgba", "borde" / "r-radius", "p" / "adding"). An
                // edit must keep the concatenated text intact, or the CSS property on the seam
                // breaks.
                WriteLiteral(@"
<style>
    .hero-page-container {
        display: flex;
        flex-direction: column;
        gap: 120px;
        margin-top: 120px;
        padding: 0 32px;
        max-width: var(--header-section-width, 1240px);
        margin-left: auto;
        margin-right: auto;
        width: 100%;
    }
    .search-wrapper {
        width: 100%;
        position: relative;
        margin-top: 32px;
        margin-bottom: 12px;
    }
    .search-input {
        width: 100%;
        background: linear-gradient(to bottom, #ffffff 0%, #fcfaf7 60%, #f4ece1 100%);
        border: 1px solid rgba(112, 17, 72, 0.2);
        box-shadow: 0 2px 12px rgba(112, 17, 72, 0.05);
        color: #212b36;
        padding: 12px 16px 12px 48px;
        border-radius: 9999px;
        font-size: 14px;
        font-weight: 600;
    }
    .search-input:focus {
        outline: none;
        border-color: rgba(112, 17, 72, 0.6);
        box-shadow: 0 0 0 4px rgba(112, 17, 72, 0.1);
        background: #ffffff;
    }
    .search-icon {
        position: absolute;
        left: 16px;
        top: 50%;
        transform: translateY(-50%);
        color:");
                WriteLiteral(@" rgba(112, 17, 72, 0.6);
    }
    .btn-autorizar {
        width: 100%;
        height: 48px;
        min-height: 48px;
        border-radius: 9999px;
        font-size: 15px;
        font-weight: 800;
        cursor: pointer;
        transition: all 0.3s ease;
        display: flex;
        align-items: center;
        justify-content: center;
        gap: 10px;
        position: relative;
        text-transform: none;
        letter-spacing: normal;
        background: linear-gradient(to bottom, #ffffff 0%, #fcfaf7 60%, #f4ece1 100%);
        border: 1px solid rgba(112, 17, 72, 0.15);
        color: #212b36;
        box-shadow: 0 2px 0 rgba(0,0,0,0.01), 0 4px 8px rgba(112, 17, 72, 0.04), inset 0 1px 1px rgba(255,255,255,0.8);
        text-shadow: none;
    }
    .btn-autorizar:hover {
        transform: translateY(-1px);
        border-color: rgba(112, 17, 72, 0.3);
    }
    .btn-requisicion {
        width: 100%;
        height: 48px;
        min-height: 48px;
        borde");
                WriteLiteral(@"r-radius: 9999px;
        font-size: 15px;
        font-weight: 800;
        cursor: pointer;
        transition: all 0.3s ease;
        text-transform: none;
        letter-spacing: normal;
        display: flex;
        align-items: center;
        justify-content: center;
        gap: 10px;
        background: linear-gradient(135deg, #701748, #9b2367);
        border: 1px solid rgba(112, 17, 72, 0.4);
        color: #ffffff;
        text-shadow: 0 1px 3px rgba(0,0,0,0.3);
        box-shadow: 0 4px 12px rgba(112, 17, 72, 0.3);
        position: relative;
        margin: 0;
        line-height: normal;
        font-family: inherit;
    }
    .btn-requisicion:hover {
        transform: translateY(-1px);
        box-shadow: 0 6px 16px rgba(112, 17, 72, 0.45);
        filter: brightness(1.1);
    }
    .copr-order-icon {
        display: flex;
        align-items: center;
        justify-content: center;
        width: 30px;
        height: 30px;
        border-radius: 9999px;
        background: rgba(112, 17, 72, 0.1);
        p");
                WriteLiteral(@"adding: 6px;
    }
    .btn-requisicion .copr-order-icon {
        background: rgba(255, 255, 255, 0.2);
        backdrop-filter: blur(4px);
        border: 1px solid rgba(255, 255, 255, 0.1);
    }
    .fc-event {
        cursor: pointer;
    }
");
                // No element in this page's own markup has the card-wrapper class, so this
                // animation applies only to elements added to the page later. The "backwards" fill
                // mode keeps a card in its 0% state during any animation delay.
                WriteLiteral(@"
    /* Animación fluida para las tarjetas del feed */
    .card-wrapper {
        animation: fadeInSlide 0.5s ease-out backwards;
    }
    @@keyframes fadeInSlide {
        0% { opacity: 0; transform: translateY(12px) scale(0.98); }
        100% { opacity: 1; transform: translateY(0) scale(1); }
    }
</style>
");
            }
            );
            WriteLiteral("    <div class=\"hero-page-container\">\r\n        ");
            // AntiForgeryToken returns HTML content, so Write emits it as a hidden input rather
            // than encoded text, and any script on the page can read the token from that field.
            Write(
#nullable restore
#line 20 "Modulos/Compras/Views/Recetario.cshtml"
         Html.AntiForgeryToken()

#line default
#line hidden
#nullable disable
            );
            // Nothing in this class reads the search box; its id txtBuscarVale is the only link to
            // other code.
            WriteLiteral(@"
        <!-- Barra de búsqueda inteligente -->
        <div class=""search-wrapper"">
            <iconify-icon icon=""hugeicons:search-01"" class=""search-icon"" width=""20""></iconify-icon>
            <input type=""text"" id=""txtBuscarVale"" class=""search-input"" placeholder=""Filtrar por descripción, No. de requisición o proyecto..."" />
        </div>

");
            WriteLiteral(@"        <!-- Sección 1: Trámites Pendientes de Autorizar -->
        <div class=""header-section"">
            <div class=""hero-section-header"">
                <div class=""step-badge"" style=""background: var(--omega-primary-icon-bg); border-color: rgba(112,17,72,0.2);"">1</div>
                <h2 class=""hero-section-title"">Trámites Pendientes de Autorizar</h2>
            </div>
            <p class=""hero-section-description"">Revisión dinámica del estado del presupuesto y disponibilidad ineludible para autorizar trámites de compras.</p>
            <div class=""hero-masonry"">
");
            // Users outside the three roles still get the section heading and description, but the
            // masonry container stays empty.
            if (isAdmin)
            {
                // Only the markup is written here; no click behaviour is attached in this class,
                // so the button relies on the id btnAutorizarBiometria for any handler.
                WriteLiteral(@"                <button id=""btnAutorizarBiometria"" class=""btn-primary-premium btn-autorizar hover-elevate"">
                    <iconify-icon icon=""solar:shield-check-bold-duotone"" width=""20""></iconify-icon> Autorizar Pendientes
                </button>
");
            }
            // Closes the masonry and section divs opened for section 1 whether or not the button
            // was written, so the markup stays balanced for every role.
            WriteLiteral("            </div>\r\n        </div>\r\n\r\n        <!-- Botón flotante centrado \"Crear Requisición Nueva\" (Oculto por ahora) -->\r\n        <div class=\"fixed-btn-wrapper\" style=\"display: none !important;\">\r\n            <a href=\"");
            BeginWriteAttribute("", "", 2280, "", 2280, 0);
            EndWriteAttribute();
            WriteLiteral("\" class=\"btn-requisicion\">\r\n                <div class=\"copr-order-icon\">\r\n                    <iconify-icon icon=" +
"\"solar:add-circle-bold-duotone\" width=\"20\"></iconify-icon>\r\n                </d" +
"iv>\r\n                Crear Requisición Nueva\r\n            </a>\r\n        </div>\r\n\r\n");
            WriteLiteral("");
            BeginWriteAttribute("", "", 2520, "", 2520, 0);
            EndWriteAttribute();
            WriteLiteral("");
            WriteLiteral("");
            BeginWriteAttribute("", "", 2760, "", 2760, 0);
            EndWriteAttribute();
            WriteLiteral("");
            WriteLiteral("");
            BeginWriteAttribute("", "", 3000, "", 3000, 0);
            EndWriteAttribute();
            WriteLiteral("");
            WriteLiteral("");
            WriteLiteral("");
            if (isAdmin)
            {
                WriteLiteral("");
                WriteLiteral("");
            }
            // Section 2 is static: the ids masonryProcesos, divProcesos and skeletonLoader are its
            // only hooks, and the skeleton card stays visible until other code replaces or hides
            // it.
            WriteLiteral("        <!-- Sección 2: Catálogo Recetario Compras General -->\r\n        <div class" +
"=\"header-section\">\r\n            <div class=\"hero-section-header\">\r\n                " +
"<div class=\"hero-icon-wrap\" style=\"background: var(--omega-primary-gradient); color: " +
"#ffffff; box-shadow: 0 4px 15px rgba(112, 17, 72, 0.25); border-color: rgba(255, 255" +
", 255, 0.2);\">\r\n                    <iconify-icon icon=\"solar:cart-large-minimalisti" +
"c-bold-duotone\" width=\"26\"></iconify-icon>\r\n                </div>\r\n              " +
"  <h2 class=\"hero-section-title\">Requisiciones Recetario / Entregas Físicas</h2>\r\n" +
"            </div>\r\n            <p class=\"hero-section-description\">Aprobadas y l" +
"istas para que Compras realice la entrega física del trámite a Obra o Áreas.</p" +
">\r\n            <div class=\"hero-masonry\" id=\"masonryProcesos\" style=\"margin-top: 1" +
"6px;\">\r\n                <div id=\"divProcesos\" class=\"apple-grid procesos-grid\">\r\n" +
"                    <!-- Loader de skeleton -->\r\n                    <div class=\"gl" +
"ass-card\" style=\"height:240px;\" id=\"skeletonLoader\">\r\n                        <div" +
" class=\"skeleton-block\" style=\"height:28px;width:160px;border-radius:12px;\"></div>" +
"\r\n                        <div class=\"skeleton-block\" style=\"height:14px;width:100%;" +
"border-radius:6px;\"></div>\r\n                        <div class=\"skeleton-block\" st" +
"yle=\"height:14px;width:80%;border-radius:6px;\"></div>\r\n                        <di" +
"v class=\"skeleton-block\" style=\"height:60px;width:100%;border-radius:16px;margin-t" +
"op:16px;\"></div>\r\n                    </div>\r\n                </div>\r\n           " +
" </div>\r\n        </div>\r\n\r\n    </div>\r\n");
            WriteLiteral("");
            WriteLiteral("");
            WriteLiteral("");
            WriteLiteral("");
            WriteLiteral("");
            WriteLiteral("");
            WriteLiteral("");
            WriteLiteral("");
            WriteLiteral("");
            WriteLiteral("");
            // Runs when the layout renders "Scripts". It reads cspNonce from ExecuteAsync's scope,
            // which was already set before any section could run.
            DefineSection("Scripts", async() => {
                WriteLiteral("\r\n    <!-- FullCalendar ya no es necesario centralizado -->\r\n    ");
                // Opens a scope for a script element with start and end tags. The empty delegate
                // means the tag has no inline body, and the string argument is passed as the tag's
                // unique id.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "1aec44f9e4f0e91cfb839ed530c52f3f1d55e53f9f3b5b29c8ba290077812f199821", async() => {
                }
                );
                // Each helper is created through CreateTagHelper and then added to the same
                // context. RunAsync runs them all against this one tag, and the
                // UrlResolutionTagHelper resolves any "~/" paths in its attributes.
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                // Src is set from the shared static attribute, and the attribute itself is
                // recorded separately so it is also written to the output.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_0.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_0);
                // With AppendVersion, ScriptTagHelper appends a version query value derived from
                // the file's contents, so browsers fetch the script again after the file changes.
                // If the file cannot be found, src is left as given.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                // Builds the nonce attribute from exactly one value, cspNonce. The Begin, Add and
                // End calls must stay together in that order. A Content-Security-Policy that lists
                // the same nonce lets the browser run this script.
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                AddHtmlAttributeValue("", 14532, 
#nullable restore
#line 15 "Modulos/Compras/Views/Recetario.cshtml"
#line default
#line hidden
#nullable disable
                cspNonce, 14532, 19, false);
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                // After the helpers run, content that none of them modified is filled from the
                // tag's body, which is empty here.
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                // The finished tag must be written before End restores the enclosing context.
                // Reversing these two calls would write from the wrong context.
                Write(__tagHelperExecutionContext.Output);
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n");
            }
            );
        }
        #pragma warning restore 1998
        /// <summary>
        /// These properties are set on activation, before ExecuteAsync runs. Of them, this page
        /// calls only Html, for the anti-forgery token.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
