#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Marketing_Views_Marketing_Index), @"mvc.1.0.view", @"/Modulos/Marketing/Views/Marketing/Index.cshtml")]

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
#line 1 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/Marketing/Index.cshtml"
using Microsoft.AspNetCore.Http;

#line default
#line hidden
#nullable disable
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Marketing/Views/Marketing/Index.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable restore
    internal sealed class Modulos_Marketing_Views_Marketing_Index : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<object>
    #nullable disable
    {
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/admin/marketing/js/marketing-page.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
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
            WriteLiteral("\r\n");
#nullable restore
#line 2 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/Marketing/Index.cshtml"
  
    ViewData["Title"] = "Marketing";
    Layout = "~/Views/Shared/_Layout.cshtml";

    var cspNonce = Context.Items["CspNonce"] as string ?? "";

#line default
#line hidden
#nullable disable
            WriteLiteral("\r\n");
            DefineSection("SaasSkeletonData", async() => {
                WriteLiteral("\r\n<div id=\"saasSkeletonData\" class=\"max-w-7xl mx-auto px-4 sm:px-6 lg:px-8 py-6 space-y-6\">\r\n    <div class=\"flex items-center justify-between\">\r\n        <div class=\"skeleton-detail-badge-skeleton\" style=\"width:150px;height:1.5rem;\"></div>\r\n    </div>\r\n\r\n    <div class=\"saas-card\">\r\n        <div class=\"saas-card-header\">\r\n            <div>\r\n                <div class=\"skeleton-detail-badge-skeleton\" style=\"width:130px;\"></div>\r\n                <div class=\"skeleton-detail-badge-skeleton mt-2\" style=\"width:160px;height:0.75rem;\"></div>\r\n            </div>\r\n            <div class=\"flex gap-2\">\r\n                <div class=\"skeleton-detail-badge-skeleton\" style=\"width:140px;height:2rem;border-radius:9999px;\"></div>\r\n                <div class=\"skeleton-detail-badge-skeleton\" style=\"width:140px;height:2rem;border-radius:9999px;\"></div>\r\n            </div>\r\n        </div>\r\n        <div class=\"grid grid-cols-2 md:grid-cols-4 gap-4 p-6\">\r\n            ");
                WriteLiteral("\r\n");
#nullable restore
#line 26 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/Marketing/Index.cshtml"
             for (int i = 0; i < 4; i++)
            {

#line default
#line hidden
#nullable disable
                WriteLiteral(@"                <div>
                    <div class=""skeleton-detail-badge-skeleton"" style=""width:100px;height:0.75rem;""></div>
                    <div class=""skeleton-detail-badge-skeleton mt-1"" style=""width:80px;height:1.5rem;""></div>
                    <div class=""skeleton-detail-badge-skeleton mt-1"" style=""width:120px;height:0.625rem;""></div>
                </div>
");
#nullable restore
#line 32 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/Marketing/Index.cshtml"
            }

#line default
#line hidden
#nullable disable
                WriteLiteral("        </div>\r\n    </div>\r\n\r\n    <div class=\"grid grid-cols-1 md:grid-cols-3 gap-6\">\r\n");
#nullable restore
#line 37 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/Marketing/Index.cshtml"
         for (int i = 0; i < 3; i++)
        {

#line default
#line hidden
#nullable disable
                WriteLiteral(@"            <div class=""saas-card p-6 space-y-4"">
                <div class=""skeleton-detail-badge-skeleton"" style=""width:120px;""></div>
                <div class=""space-y-2"">
                    <div class=""skeleton-detail-badge-skeleton"" style=""width:100%;height:1rem;border-radius:0.25rem;""></div>
                    <div class=""skeleton-detail-badge-skeleton"" style=""width:90%;height:1rem;border-radius:0.25rem;""></div>
                    <div class=""skeleton-detail-badge-skeleton"" style=""width:80%;height:1rem;border-radius:0.25rem;""></div>
                    <div class=""skeleton-detail-badge-skeleton"" style=""width:95%;height:1rem;border-radius:0.25rem;""></div>
                    <div class=""skeleton-detail-badge-skeleton"" style=""width:70%;height:1rem;border-radius:0.25rem;""></div>
                </div>
            </div>
");
#nullable restore
#line 51 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/Marketing/Index.cshtml"
        }

#line default
#line hidden
#nullable disable
                WriteLiteral("    </div>\r\n</div>\r\n<script>\r\nwindow[\'__saasSkeletonReady\']=true;\r\ndocument.dispatchEvent(new CustomEvent(\'saasSkeletonReady\'));\r\n</script>\r\n");
                WriteLiteral("\r\n\r\n<div");
                BeginWriteAttribute("x-data", "\r\n    x-data=\"", 2234, "\"", 2484, 0);
                EndWriteAttribute();
                WriteLiteral(">\r\n    ");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "1caf4abf07b85cd6c05848f3edd33cfb82b61c197779", async() => {
                }
                );
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
#nullable restore
#line 76 "/home/runner/work/pelvetor/pelvetor/EnlaceComercialPro/Modulos/Marketing/Views/Marketing/Index.cshtml"
__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_0.Value;

#line default
#line hidden
#nullable disable
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_0);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                AddHtmlAttributeValue("", 3312, cspNonce, 3312, 20, false);
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n</div>\r\n");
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
