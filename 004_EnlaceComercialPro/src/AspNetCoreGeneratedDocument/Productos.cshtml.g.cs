#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Inventarios_Views_Productos), @"mvc.1.0.view", @"/Modulos/Inventarios/Views/Productos.cshtml")]

namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;

    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Inventarios/Views/Productos.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Modulos_Inventarios_Views_Productos : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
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
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line (1,2)-(4,1) "/Desarrollo/EnlaceSuite.Inventarios/EnlaceComercialPro/Modulos/Inventarios/Views/Productos.cshtml"
  
    ViewData["Title"] = "Productos";
    ViewData["PageTitle"] = "Productos";
    ViewData["ActiveMenu"] = "Productos";
    Layout = "~/Shared/_Layout.cshtml";
    string cspNonce = Context.Items["CspNonce"] as string ?? "";

#line default
#line hidden
#nullable disable
            WriteLiteral("\r\n");
#nullable restore
#line (41, 2) - (512, 1) "/Desarrollo/EnlaceSuite.Inventarios/EnlaceComercialPro/Modulos/Inventarios/Views/Productos.cshtml"
Write(Html.AntiForgeryToken());

#line default
#line hidden
#nullable disable
            WriteLiteral("\r\n");
            DefineSection("Styles", async() => {
                WriteLiteral(@"
    <style>
        /* ── Stats cards ── */
        .prod-stats {
            display: grid;
            grid-template-columns: repeat(auto-fit, minmax(140px, 1fr));
            gap: 12px;
            margin-bottom: 20px;
        }
        .prod-stat-card {
            background: var(--cf-bg-card);
            border: 1px solid var(--cf-border);
            border-radius: var(--cf-radius);
            padding: 14px 16px;
            cursor: pointer;
            transition: all 0.18s;
            border-top: 3px solid transparent;
        }
        .prod-stat-card.active { border-top-color: var(--cf-laurel); }
        .prod-stat-card.filter-activo.active { border-top-color: var(--cf-success); }
        .prod-stat-card.filter-inactivo.active { border-top-color: var(--cf-neutral-500); }
        .prod-stat-card.filter-con-existencia.active { border-top-color: var(--cf-info); }
        .prod-stat-card.filter-sin-existencia.active { border-top-color: var(--cf-danger); }
        .prod-stat-card:hover { background: var(--cf-bg-card-hover); }
        .prod-stat-card .stat-icon {
            width: 34px; height: 34px;
            border-radius: var(--cf-radius-sm);
            display: flex; align-items: center; justify-content: center;
            font-size: 15px; margin-bottom: 8px;
        }
        .prod-stat-card .stat-val {
            font-size: 22px; font-weight: 700; color: var(--cf-text-primary); line-height: 1;
        }
        .prod-stat-card .stat-lbl {
            font-size: 11px; color: var(--cf-text-tertiary); font-weight: 600;
            margin-top: 3px;
        }
        .prod-stat-card.filter-total.active .stat-lbl         { color: var(--cf-laurel); }
        .prod-stat-card.filter-activo.active .stat-lbl        { color: var(--cf-success); }
        .prod-stat-card.filter-inactivo.active .stat-lbl      { color: var(--cf-neutral-500); }
        .prod-stat-card.filter-con-existencia.active .stat-lbl { color: var(--cf-info); }
        .prod-stat-card.filter-sin-existencia.active .stat-lbl  { color: var(--cf-danger); }
        .prod-stat-card.filter-total.active .stat-val         { color: var(--cf-laurel); }
        .prod-stat-card.filter-activo.active .stat-val        { color: var(--cf-success); }
        .prod-stat-card.filter-inactivo.active .stat-val      { color: var(--cf-neutral-500); }
        .prod-stat-card.filter-con-existencia.active .stat-val { color: var(--cf-info); }
        .prod-stat-card.filter-sin-existencia.active .stat-val  { color: var(--cf-danger); }

        /* ── Table actions ── */
        .prod-actions { display: flex; gap: 4px; justify-content: flex-end; flex-wrap: wrap; }
        .prod-actions .btn { padding: 4px 8px; font-size: 11px; }
        .prod-actions .btn i { font-size: 10px; }

        /* ── Compact mode ── */
        .data-table.table-compact { table-layout: fixed; width: 100%; }
        .data-table.table-compact.auto-fit { table-layout: auto; }
        .data-table.table-compact th,
        .data-table.table-compact td {
            white-space: nowrap;
            overflow: hidden;
            text-overflow: ellipsis;
        }
        .data-table.table-compact td:nth-child(3),
        .data-table.table-compact td:nth-child(5) {
            font-family: monospace;
            font-size: 11px;
        }
        .data-table.table-compact td:nth-child(6),
        .data-table.table-compact td:nth-child(7),
        .data-table.table-compact td:nth-child(11) {
            white-space: normal;
            overflow: hidden;
            text-overflow: ellipsis;
            display: -webkit-box;
            -webkit-line-clamp: 2;
            -webkit-box-orient: vertical;
            word-break: break-word;
            line-height: 1.3;
            max-height: 2.6em;
        }
        .data-table.table-compact th {
            font-size: 11px;
            padding: 8px 6px;
            position: relative;
            user-select: none;
        }
        .data-table.table-compact td {
            font-size: 13px;
            padding: 6px;
            vertical-align: middle;
        }

        /* ── Column resize handles ── */
        .col-resize-handle {
            position: absolute;
            top: 0; right: 0;
            width: 6px; height: 100%;
            cursor: col-resize;
            user-select: none;
            z-index: 1;
            border-right: 2px solid transparent;
            transition: border-color 0.15s;
        }
        .col-resize-handle:hover,
        .col-resize-handle.resizing {
            border-right-color: var(--cf-primary);
        }

        /* ── Column visibility dropdown ── */
        .col-toggle-btn {
            position: relative;
        }
        .col-toggle-dropdown {
            display: none;
            position: absolute;
            right: 0;
            top: 100%;
            z-index: 100;
            min-width: 210px;
            max-height: 380px;
            overflow-y: auto;
            background: var(--cf-bg-card);
            border: 1px solid var(--cf-border);
            border-radius: var(--cf-radius-sm);
            box-shadow: 0 4px 16px rgba(0,0,0,0.2);
            padding: 6px 0;
        }
        .col-toggle-dropdown.open {
            display: block;
        }
        .col-toggle-dropdown label {
            display: flex;
            align-items: center;
            gap: 8px;
            padding: 6px 14px;
            font-size: 12px;
            color: var(--cf-text-primary);
            cursor: pointer;
            transition: background 0.12s;
            white-space: nowrap;
        }
        .col-toggle-dropdown label:hover {
            background: var(--cf-bg-card-hover);
        }

        /* ── Reorder buttons ── */
        .reorder-btns {
            display: inline-flex;
            flex-direction: column;
            gap: 0;
            margin-left: 4px;
            vertical-align: middle;
        }
        .reorder-btns button {
            background: none;
            border: none;
            cursor: pointer;
            padding: 0;
            font-size: 9px;
            line-height: 1;
            color: var(--cf-text-tertiary);
            transition: color 0.15s;
        }
        .reorder-btns button:hover {
            color: var(--cf-primary);
        }
        .reorder-btns button:disabled {
            color: var(--cf-border-light);
            cursor: default;
        }
    </style>
");
            }
            );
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
            WriteLiteral("");
            WriteLiteral("");
            WriteLiteral("");
            DefineSection("Scripts", async() => {
                WriteLiteral("\r\n");
                WriteLiteral("    ");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("ALIAS", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "c01c645332b54f8e57e9248ac72e942dce7fc4b91719702", async() => {
                }
                );
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_0.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_0);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
#nullable restore
#line (57, 22) - (57, 32) 33 "/Desarrollo/EnlaceSuite.Inventarios/EnlaceComercialPro/Modulos/Inventarios/Views/Productos.cshtml"
AddHtmlAttributeValue("", 1815, cspNonce, 1815, 16, false);

#line default
#line hidden
#nullable disable
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n");
            }
            );
        }
        #pragma warning restore 1998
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
        #nullable disable
    }
}
#pragma warning restore 1591
