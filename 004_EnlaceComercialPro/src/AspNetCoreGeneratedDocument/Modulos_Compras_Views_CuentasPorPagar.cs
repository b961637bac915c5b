/*
 * Renders the accounts-payable page inside a side-menu layout, with four empty tables, a summary
 * box, category buttons and a search input. ExecuteAsync first sets the layout and page data and
 * reads a nonce that the request pipeline stored in HttpContext.Items. It then registers a
 * stylesheet section and writes the static markup in order. Last, it runs tag helpers on a single
 * script element, which gets a resolved, version-stamped src and the nonce attribute. Nothing here
 * fills the tables or binds the buttons and search box, so the page depends on that script and on
 * the element ids written here.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Compras_Views_CuentasPorPagar), @"mvc.1.0.view", @"/Modulos/Compras/Views/cuentasPorPagarApp.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line default
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
#nullable restore
#line (1,2)-(1,18) "D:\EnlaceSuiteCore9.0\Server\Modulos\Shared\_ViewImports.cshtml"
using EnlaceComercialPro;

#line default
#line hidden
#nullable disable
#nullable restore
#line (2,2)-(2,39) "D:\EnlaceSuiteCore9.0\Server\Modulos\Shared\_ViewImports.cshtml"
using Microsoft.AspNetCore.Authorization;

#line default
#line hidden
#nullable disable
#nullable restore
#line (3,2)-(3,45) "D:\EnlaceSuiteCore9.0\Server\Modulos\Shared\_ViewImports.cshtml"
using Microsoft.AspNetCore.Authentication.Cookies;

#line default
#line hidden
#nullable disable
#nullable restore
#line (4,2)-(4,29) "D:\EnlaceSuiteCore9.0\Server\Modulos\Shared\_ViewImports.cshtml"
using System.Security.Claims;

#line default
#line hidden
#nullable disable
    // The Identifier value is the view path that MVC uses to find this page class.
    // CreateNewOnMetadataUpdate makes runtime metadata updates replace the type rather than patch
    // it in place.
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Compras/Views/CuentasPorPagar.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable restore
    internal sealed class Modulos_Compras_Views_CuentasPorPagar : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    #nullable disable
    {
        /// <summary>
        /// This attribute object holds no per-request data, so one static instance is shared by
        /// every render. The leading ~ is resolved against the application base path when the
        /// script tag is processed.
        /// </summary>
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/Modulos/Compras/js/CuentasPorPagar.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        #line hidden
        #pragma warning disable 0649
        /// <summary>
        /// This holds the context of the tag-helper element being rendered. Begin assigns it and
        /// End restores the previous one, so it is only valid between those two calls.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
        #pragma warning restore 0649
        /// <summary>
        /// The runner initializes and processes every tag helper added to the current execution
        /// context.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
        #pragma warning disable 0169
        private string __tagHelperStringValueBuffer;
        #pragma warning restore 0169
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __backed__tagHelperScopeManager = null;
        /// <summary>
        /// The scope manager is created on first use and then reused for every tag-helper element
        /// on the page. It is bound to the page's StartTagHelperWritingScope and
        /// EndTagHelperWritingScope, so an element's child content is buffered instead of being
        /// written straight to the response.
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
        /// These three helpers are created anew for the script element on each render. They are
        /// fields only so the render steps can set their properties between creation and the runner
        /// call.
        /// </summary>
        private global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper;
        private global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;
        #pragma warning disable 1998
        /// <summary>
        /// Markup is written to the output in source order. Moving the script block earlier would
        /// let it run before the tables and buttons it works with have been parsed.
        /// </summary>
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line (1,11)-(1,28) "D:\EnlaceSuiteCore9.0\Server\Modulos\Compras\Views\CuentasPorPagar.cshtml"
  
    // If a layout does not render a section the page defines, ASP.NET Core throws at render time.
    // The Css section below therefore needs a matching RenderSection in this layout.
    Layout = "~/Shared/_SideMenuLayout.cshtml";
    // If the key is missing or holds a non-string, the cast yields null and the fallback gives an
    // empty string, so later code never handles null.
    var nonce = Context.Items["CspNonce"] as string ?? "";
    // This view never reads these ViewData entries back. Only other views or the layout can use
    // them, so renaming a key here silently breaks whatever reads it.
    ViewData["Title"] = "APortal - Cuentas por Pagar";
    ViewData["ActivePage"] = "CuentasPorPagar";
    ViewData["PageHeader"] = "Cuentas por Pagar";
    ViewData["IsPopup"] = true;

#line default
#line hidden
#nullable disable

            WriteLiteral("\r\n");
            // The section body writes only fixed link tags. The layout decides where in the page
            // they end up.
            DefineSection("Css", async() => {
                WriteLiteral(@"
    <link rel=""stylesheet"" href=""https://cdn.jsdelivr.net/npm/bootstrap-icons@1.11.3/font/bootstrap-icons.min.css"">
    <link href=""https://fonts.googleapis.com/css2?family=Inter:wght@400;500;600;700&display=swap"" rel=""stylesheet"">
    <link href=""https://cdn.jsdelivr.net/npm/chart.js@4.4.0/dist/chart.umd.min.css"" rel=""stylesheet"">
");
            }
);
            // The tables tablaCxP, tablaEdoActual, tablaVencidos and tablaVencidosAcum, and the
            // resumen box, are written empty. Any rows must be built client-side by looking up
            // these exact ids.
            WriteLiteral(@"
<!-- ======================== MAIN CONTENT ======================== -->
<main class=""+main"" id=""cxpMain"">
    <!-- Top bar: search, folios total, year toggle -->
    <div class=""d-flex flex-wrap align-items-center justify-content-between mb-xl-8 mb-4"" style=""gap:12px"">
        <h5 class=""m-0"">Facturas</h5>
        <div class=""d-flex align-items-center gap-2 flex-wrap"">
            

        </div>
    </div>

    <!-- ============================================ -->
    <!-- SECTION 1: PAGOS PROGRAMADOS                 -->
    <!-- ============================================ -->
    <div class=""glass-card mb-xl-8 mb-4"">
        <div class=""d-flex align-items-center justify-content-between flex-wrap"" style=""gap:10px"">
            <h5 style=""margin:0"">Facturas Programadas - No Pagadas</h5>
        </div>

        <!-- Category pills -->
        <div class=""d-flex flex-wrap align-items-center"" style=""gap:6px;margin:10px 0;"">
            <button class=""btn"" onclick=""sendSignal('R')"" id=""btnR"">
                <b>[R]</b> Financiamientos
          ");
            // Each button passes a fixed code to sendSignal. The set includes pairs that differ
            // only in case, such as 'DP' and 'dp', and 'Fp' and 'fp'. Code that handles them must
            // therefore compare case-sensitively, or Donativos and Devoluciones Pendientes would
            // be treated as the same category.
            WriteLiteral("  </button>\r\n            <button class=\"btn\" onclick=\"sendSignal(\'Ip\')\">none</button>\r\n            <button class=\"btn\" onclick=\"sendSignal(\'rP\')\">Proveedores Relacionados</button>\r\n            <button class=\"btn\" onclick=\"sendSignal(\'DP\')\">Donativos</button>\r\n            <button class=\"btn\" onclick=\"sendSignal(\'Pp\')\">Proveeduría Ventas</button>\r\n            <button class=\"btn\" onclick=\"sendSignal(\'Mp\') \">Proveeduría Mercancía</button>\r\n            <button class=\"btn\" onclick=\"sendSignal(\'TP\') \"><b>[T]</b> Regalías/Tecnología</button>\r\n            <button class=\"btn\" onclick=\"sendSignal(\'Hp\') \">Honorarios Médicos</button>\r\n            <button class=\"btn\" onclick=\"sendSignal(\'Lp\') \">Viáticos Viajes</button>\r\n            <button class=\"btn\" onclick=\"sendSignal(\'Sp\') \">Servicios Varios</button>\r\n            <button class=\"btn\" onclick=\"sendSignal(\'Fp\')\">Compra Activo Fijo</button>\r\n            <button class=\"btn\" onclick=\"sendSignal(\'Op\') \">Mantenimiento Activos</button>\r\n            <button class=\"btn\" onclick=\"sendSignal(\'Bp\')\">Proveedores Batas Hospitalarias</button>\r\n            <button class=\"btn\" onclick=\"sendSignal(\'np\') \">Nóminas</button");
            WriteLiteral(@">
            <button class=""btn"" onclick=""sendSignal('dp') "">Devoluciones Pendientes por Aplicar</button>
            <button class=""btn"" onclick=""sendSignal('cp') "">Cheques por cobrar devueltos</button>
            <button class=""btn"" onclick=""sendSignal('fp') "">Pagos electrónicos / SPEI</button>
            <button class=""btn"" onclick=""sendSignal('Jp') "">Cheques a Revisar</button>
        </div>

        <div id=""resumen"" class=""resumen-box""></div>

        <div class=""tbl-wrap cxp-scrollable"" style=""max-height:55vh"">
            <table class=""table cxp-table"" id=""tablaCxP""></table>
        </div>
    </div>

    <!-- ============================================ -->
    <!-- SECTION 2: ESTADO ACTUAL POR PROVEEDORES     -->
    <!-- ============================================ -->
    <div class=""glass-card mb-xl-8 mb-4"">
        <div class=""d-flex align-items-center justify-content-between flex-wrap"" style=""gap:10px"">
            <h5 style=""margin:0"">Estado Actual por Proveedores</h5>
        </div>
        <p class=""ec-muted"" style=""margin:8px 0 4px"">Haga clic en cualquier proveedor para ver sus facturas pendientes.</p>
        <div class=""tbl-wrap cxp-scrollable"" style=""max-height:50vh"">
            <table class=""table cxp-table"" id=""tablaEdoActual""></table>
        </div>
    ");
            // The txtBuscarV input has no inline handler. Filtering of the overdue table can only
            // come from script that finds the input by id.
            WriteLiteral(@"
</div>

    <!-- ============================================ -->
    <!-- SECTION 3: SALDOS VENCIDOS                   -->
    <!-- ============================================ -->
    <div class=""glass-card mb-xl-8 mb-4"">
        <div class=""d-flex align-items-center justify-content-between flex-wrap"" style=""gap:10px"">
            <h5 style=""margin:0"">Saldos Vencidos</h5>

        <div class=""d-flex align-items-center gap-2 flex-wrap"">
                
  <section class=""container-fluid p-4"" style=""width:71.5%;"">
                <input type=""text"" class=""pill-search"" id=""txtBuscarV"" placeholder=""Buscar por proveedor o folio..."">
        </section>

        </div>
        <p class=""ec-muted p-2"" style=""margin:8px 0 4px"">Desglosa Facturas vencidas.</p>
    </div>
        <div class=""tbl-wrap cxp-scrollable"" style=""max-height:50vh"">
            <table class=""table cxp-table"" id=""tablaVencidos""></table>
        </div>
    </div>

    <!-- ============================================ -->
    <!-- SECTION 4: SALDOS VENCIDOS ACUMULADOS        -->
    <!-- ============================================ -->
    <div class=""glass-card mb-xl-8 mb-4"">
        <div class=""d-f");
            // This literal continues the class name split across the previous write ("d-f" then
            // "lex…"). Both writes go to the same output one after the other, so the browser
            // receives an unbroken "d-flex". Editing either half alone would corrupt the class.
            WriteLiteral(@"lex align-items-center justify-content-between flex-wrap"" style=""gap:10px"">
            <h5 style=""margin:0"">Saldos Vencidos Acumulados</h5>
        </div>
        <div class=""tbl-wrap cxp-scrollable"" style=""max-height:40vh"">
            <table class=""table cxp-table"" id=""tablaVencidosAcum""></table>
        </div>
    </div>
</main>

<!-- Partial factura modal -->
<partial name=""~/Modulos/Compras/Views/_PartialFacturaCxP.cshtml"" />

");
            // This writes the whitespace that comes before the script element.
            WriteLiteral("\r\n    ");
            // Begin pushes a new execution context for a script element with explicit start and
            // end tags and an empty body. The string argument is an opaque id that must stay
            // unique within the page.
            __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "dcb340d43b393e4a93d2e3e3aad3c00f5b967c9c6db928", async() => {
            }
            );
            // UrlResolutionTagHelper resolves the ~ path in src. ScriptTagHelper also handles src
            // and asp-append-version.
            __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
            __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
            __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
            __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
            __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
            __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
#nullable restore
#line (162,18)-(162,20) "D:\EnlaceSuiteCore9.0\Server\Modulos\Compras\Views\CuentasPorPagar.cshtml"
// ScriptTagHelper needs Src as a property as well as an attribute, so it can locate the file when
// it computes the version stamp.
__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_0.Value;

#line default
#line hidden
#nullable disable
            // Adding the attribute to the context keeps src in the element's attribute list, where
            // the helpers read and rewrite it.
            __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_0);
            // With AppendVersion on, ScriptTagHelper adds a v= query value computed from the
            // file's contents. After the file changes, browsers then request the new copy instead
            // of serving a cached one.
            __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
            __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
            // This opens the nonce attribute with exactly one value part. It must be paired with
            // EndAddHtmlAttributeValues before the runner executes, or the attribute is not added
            // to the context.
            BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
#nullable restore
#line (162,55)-(162,60) "D:\EnlaceSuiteCore9.0\Server\Modulos\Compras\Views\CuentasPorPagar.cshtml"
// The false flag marks the nonce as a runtime value rather than literal markup, so it is
// HTML-encoded when the attribute is written.
AddHtmlAttributeValue("", 2554, nonce, 2554, 6, false);

#line default
#line hidden
#nullable disable
            EndAddHtmlAttributeValues(__tagHelperExecutionContext);
            // The runner calls Init and then Process on each added helper, and these can rewrite
            // the element's attributes and content.
            await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
            // If no helper replaced the content, the empty child body is rendered. This leaves the
            // element with an empty body between its start and end tags.
            if (!__tagHelperExecutionContext.Output.IsContentModified)
            {
                await __tagHelperExecutionContext.SetOutputContentAsync();
            }
            Write(__tagHelperExecutionContext.Output);
            // End pops this element's context and restores the enclosing one. Here that is the
            // page level, so no tag-helper context stays active afterwards.
            __tagHelperExecutionContext = __tagHelperScopeManager.End();
            WriteLiteral("\r\n");
        }
        #pragma warning restore 1998
        /// <summary>
        /// The page activator sets these injected helpers before ExecuteAsync runs. Their private
        /// setters keep the page's own code from replacing them.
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
