#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Marketing_Views_Landings_Index), @"mvc.1.0.view", @"/Modulos/Marketing/Views/Landings/Index.cshtml")]

namespace AspNetCoreGeneratedDocument
{
    #line default
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    #nullable restore
    #line 1 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/_ViewImports.cshtml"
using EnlaceComercialPro

#line default
#line hidden
#nullable disable
    ;
    #nullable restore
    #line 2 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
    #nullable restore
    #line 3 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
    #nullable restore
    #line 4 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
    #nullable restore
    #line 5 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
    #nullable restore
    #line 6 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
    #nullable restore
    #line 7 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
    #nullable restore
    #line 8 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
    #nullable restore
    #line 9 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
    #nullable restore
    #line 10 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/_ViewImports.cshtml"
using EnlaceComercialPro.TagHelpers

#line default
#line hidden
#nullable disable
    ;
    #nullable restore
    #line 11 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/_ViewImports.cshtml"
using Microsoft.AspNetCore.Mvc.Rendering

#line default
#line hidden
#nullable disable
    ;
    #nullable restore
    #line 12 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/_ViewImports.cshtml"
using Microsoft.AspNetCore.Mvc.TagHelpers

#line default
#line hidden
#nullable disable
    ;
#nullable restore
#line 1 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/Landings/Index.cshtml"
using Microsoft.AspNetCore.Http;

#line default
#line hidden
#nullable disable
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Marketing/Views/Landings/Index.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable restore
    internal sealed class Modulos_Marketing_Views_Landings_Index : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<object>
    #nullable disable
    {
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/admin/marketing/js/landings-page.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        #line hidden
        #pragma warning disable 0649
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
        #pragma warning restore 0649
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
        private string __tagHelperStringValueBuffer;
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __backed__tagHelperScopeManager = null;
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
        private global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper;
        private global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;
        #pragma warning disable 1998
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
            WriteLiteral("\n");
#nullable restore
#line 2 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/Landings/Index.cshtml"
  
    ViewData["Title"] = "Landings";
    Layout = "~/Views/Shared/_Layout.cshtml";

    var cspNonce = Context.Items["CspNonce"] as string ?? "";

#line default
#line hidden
#nullable disable
#nullable restore
#line 7 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/Landings/Index.cshtml"
Write(Html.AntiForgeryToken());

#line default
#line hidden
#nullable disable
            WriteLiteral("\n<link rel=\"stylesheet\" href=\"/admin/marketing/css/landings.css\"");
            BeginWriteAttribute("nonce", " nonce=\"", 221, "\"", 248, 1);
#nullable restore
#line 8 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/Landings/Index.cshtml"
WriteAttributeValue("", 228, cspNonce, 228, 20, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(" />\n<script src=\"/admin/marketing/js/landings.js\"");
            BeginWriteAttribute("nonce", " nonce=\"", 298, "\"", 325, 1);
#nullable restore
#line 11 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/Landings/Index.cshtml"
WriteAttributeValue("", 305, cspNonce, 305, 20, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral("></script>\n");
            DefineSection("SaasSkeletonData", async() => {
                WriteLiteral(@"
    <div class=""max-w-7xl mx-auto px-4 sm:px-6 lg:px-8 py-6"" id=""saasSkeletonData"">
        <div class=""flex items-center justify-between mb-6"">
            <div class=""skeleton-bar"" style=""width:200px; height:1.5rem;""></div>
            <div class=""skeleton-detail-badge-skeleton"" style=""width:100px; height:2.25rem; border-radius:9999px;""></div>
        </div>

        <div class=""saas-card mb-6"">
            <div class=""saas-card-header"">
                <div><div class=""skeleton-bar"" style=""width:150px;""></div></div>
                <div class=""skeleton-bar-sm"" style=""width:110px;""></div>
            </div>
            <div class=""overflow-x-auto"">
                <table class=""saas-table"">
                    <thead>
                        <tr>
                            <th><div class=""skeleton-bar-sm""></div></th>
                            <th><div class=""skeleton-bar-sm""></div></th>
                            <th><div class=""skeleton-bar-sm""></div></th>
                            <th><div class=""skeleton-bar-sm""></div></th>
     ");
                WriteLiteral("                       <th><div class=\"skeleton-bar-sm\"></div></th>\n                            <th><div class=\"skeleton-bar-sm\"></div></th>\n                        </tr>\n                    </thead>\n                    <tbody>");
#nullable restore
#line 41 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/Landings/Index.cshtml"
                     for (int i = 0; i < 6; i++)
                    {

#line default
#line hidden
#nullable disable
                WriteLiteral(@"                        <tr class=""mkt-skeleton-row"">
                            <td><div class=""skeleton-bar-sm"" style=""width:40px""></div></td>
                            <td>
                                <div class=""skeleton-bar"" style=""width:140px""></div>
                                <p class=""skeleton-bar-sm mt-1"" style=""width:160px""></p>
                            </td>
                            <td><div class=""skeleton-bar-sm"" style=""width:80px""></div></td>
                            <td><div class=""skeleton-bar-sm"" style=""width:90px""></div></td>
                            <td>
                                <div class=""skeleton-bar"" style=""width:60px""></div>
                                <div class=""mkt-skeleton-bar-thin mt-1""><div class=""mkt-skeleton-bar-thin-fill""></div></div>
                            </td>
              ");
                WriteLiteral(@"              <td><div class=""skeleton-detail-badge-apps"" style=""width:70px""></div></td>
                            <td>
                                <div class=""mkt-actions"">
                                    <div class=""skeleton-detail-badge-apps"" style=""width:16px""></div>
                                    <div class=""skeleton-detail-badge-apps"" style=""width:16px""></div>
                                    <div class=""skeleton-detail-badge-apps"" style=""width:16px""></div>
                                </div>
                            </td>
                        </tr>");
#nullable restore
#line 55 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/Landings/Index.cshtml"
                    }

#line default
#line hidden
#nullable disable
                WriteLiteral("</tbody>\n                </table>\n            </div>\n        </div>\n    </div>\n    <script>\n    window[\'__saasSkeletonReady\']=true;\n    document.dispatchEvent(new CustomEvent(\'saasSkeletonReady\'));\n    </script>\n");
                WriteLiteral("\n\n<div");
                BeginWriteAttribute("x-data", "\n    x-data=\"", 3130, "\"", 3266, 0);
                EndWriteAttribute();
                WriteLiteral(">\n    ");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "f174a88402b151c550e9bd5bf6859436c88a26f854588", async() => {
                }
                );
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
#nullable restore
#line 82 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/Landings/Index.cshtml"
__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_0.Value;

#line default
#line hidden
#nullable disable
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_0);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                AddHtmlAttributeValue("", 3299, cspNonce, 3299, 20, false);
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\n</div>\n");
            }
            );
        }
        #pragma warning restore 1998
        [Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public IUrlHelper Url { get; private set; } = default!;
        [Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public IViewComponentHelper Component { get; private set; } = default!;
        [Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public IJsonHelper Json { get; private set; } = default!;
        [Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public IHtmlHelper<dynamic> Html { get; private set; } = default!;
        #nullable disable
    }
}
#pragma warning restore 1591
