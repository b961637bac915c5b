/*
 * Renders the Repse dashboard page into the shared layout: the body itself writes only an
 * anti-forgery token, while two named sections carry a large stylesheet and a single script tag.
 * ExecuteAsync first sets the layout, the page titles and the request's nonce, then registers the
 * Styles and Scripts sections as delegates that run later, when the layout asks for them. The
 * Scripts delegate builds one script element through three tag helpers that share one execution
 * context. It gives that element a fixed source path, version appending and the nonce, runs the
 * helpers and writes the result. The tag-helper fields and the lazily created scope manager are
 * instance state shared across that work, so each element must open and close its scope in order.
 */
#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Personal_Views_Repse), @"mvc.1.0.view", @"/Modulos/Personal/Views/Repse.cshtml")]

namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    using EnlaceComercialPro.TagHelpers;

    /// <summary>
    /// The identifier ties this class to the view path, so a request for that view resolves to this
    /// type; keep both in step if the view moves.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Personal/Views/Repse.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Modulos_Personal_Views_Repse : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #pragma warning disable 1998
        /// <summary>
        /// Runs once per render and executes in order, but the two DefineSection bodies are only
        /// stored here, so their output is produced later and the nonce they use is the local
        /// variable captured by their closures. The method awaits nothing itself, which is why the
        /// async-without-await warning is turned off around it.
        /// </summary>
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
    // Once this method finishes, the buffered body is placed into this layout, and the sections
    // below only reach the response if that layout renders sections with matching names.
    Layout = "~/Views/Shared/_Layout.cshtml";
    // Reads the value stored under CSP-Nonce in HttpContext.Items for this request; when the key
    // is missing or holds something other than a string, the as-cast yields null and the ?? turns
    // it into an empty string, so the later attribute write never receives null.
    var cspNonce = Context.Items["CSP-Nonce"] as string ?? "";

    // ViewData is shared with the layout, so both keys are available to it when it renders; the
    // title and the header carry the same text.
    ViewData["Title"] = "Repse";
    ViewData["PageHeader"] = "Repse";

            WriteLiteral("\r\n");
            // Registers the stylesheet as the Styles section; the delegate only runs when the
            // layout renders that section, and defining the same section name twice on one page
            // throws.
            DefineSection("Styles", async() => {
                // The stylesheet written next hides .dive-details cells, .modal overlays and
                // dialog elements without the open attribute by default, and only the active class
                // turns a detail cell back into a table cell. Compliance segments get a full
                // height and a width transition but no width in this stylesheet. The expired
                // colour falls back to #F59E0B whenever --rp-trend-orange is not defined, and the
                // :root block here does not define it.
                WriteLiteral("\r\n    ");
                // Every colour, radius and shadow lives in custom properties on :root with an rp
                // prefix, so changing a value there recolours cards, badges, buttons and the modal
                // together. The KPI grid uses auto-fit with a 220px minimum: in a 1000px container
                // with 16px gaps, floor((1000 + 16) / (220 + 16)) gives 4 columns of 238px each.
                // Below 768px wide, the media query forces two columns.
                WriteLiteral(@"
    <style>
        :root {
            --rp-primary: #7B1AB3;
            --rp-primary-dark: #5C0E94;
            --rp-primary-light: #F3E5F5;
            --rp-success: #10B981;
            --rp-warning: #F59E0B;
            --rp-danger: #EF4444;
            --rp-info: #3B82F6;
            --rp-bg: #F8FAFC;
            --rp-card-bg: #fff;
            --rp-text: #1E293B;
            --rp-text-muted: #64748B;
            --rp-border: #E2E8F0;
            --rp-radius: 12px;
            --rp-shadow: 0 1px 3px rgba(0,0,0,.06);
            --rp-shadow-md: 0 4px 12px rgba(0,0,0,.08);
        }

        .rp-container {
            max-width: 1400px;
            margin: 0 auto;
            padding: 0 1rem 2rem;
        }

        /* KPI Cards */
        .rp-kpi-grid {
            display: grid;
            grid-template-columns: repeat(auto-fit, minmax(220px, 1fr));
            gap: 1rem;
            margin-bottom: 1.5rem;
        }

        .rp-kpi {
            background: var(--rp-card-bg);
            border-radius: var(--rp-radius);
            padding: 1.25rem;
            box-shadow: var(--rp-shadow);
            border-left: 4px solid var(--rp-primary);
        }

        .rp-kpi--warning { border-left-color: var(--rp-warning); }
        .rp-kpi--success { border-left-color: var(--rp-success); }
        .rp-kpi--info { border-left-color: var(--rp-info); }

        .rp-kpi-value {
            font-size: 1.75rem;
            font-weight: 700;
            color: var(--rp-text);
            line-height: 1.2;
        }

        .rp-kpi-label {
            font-size: .875rem;
            color: var(--rp-text-muted);
            margin-top: .25rem;
        }

        .rp-kpi-icon {
            width: 40px;
            height: 40px;
            border-radius: 10px;
            display: flex;
            align-items: center;
            justify-content: center;
            margin-bottom: .75rem;
        }

        .rp-kpi--warning .rp-kpi-icon { background: rgba(245,158,11,.1); color: var(--rp-warning); }
        .rp-kpi--success .rp-kpi-icon { background: rgba(16,185,129,.1); color: var(--rp-success); }
        .rp-kpi--info .rp-kpi-icon { background: rgba(59,130,246,.1); color: var(--rp-info); }
        .rp-kpi--primary .rp-kpi-icon { background: rgba(123,26,179,.1); color: var(--rp-primary); }

        /* Unclassified Alert */
        .rp-alert {
            background: #FEF3C7;
            border: 1px solid #F59E0B;
            border-radius: var(--rp-radius);
            padding: 1rem 1.25rem;
            margin-bottom: 1.5rem;
            display: flex;
            align-items: flex-start;
            gap: .75rem;
        }
        .rp-alert-icon { color: #D97706; flex-shrink: 0; margin-top: 2px; }
        .rp-alert-body { flex: 1; }
        .rp-alert-title { font-weight: 600; color: #92400E; margin-bottom: .25rem; }
        .rp-alert-text { font-size: .875rem; color: #78350F; }
        .rp-alert-link {
            display: inline-flex;
            align-items: center;
            gap: .25rem;
            margin-top: .5rem;
            font-weight: 600;
            color: #92400E;
            text-decoration: none;
            font-size: .875rem;
        }
        .rp-alert-link:hover { text-decoration: underline; }

        /* Charts Grid */
        .rp-charts-grid {
            display: grid;
            grid-template-columns: 1fr;
            gap: 1.25rem;
            margin-bottom: 1.5rem;
        }

        .rp-chart-card {
            background: var(--rp-card-bg);
            border-radius: var(--rp-radius);
            padding: 1.25rem;
            box-shadow: var(--rp-shadow);
        }

        .rp-chart-title {
            font-size: .9375rem;
            font-weight: 600;
            color: var(--rp-text);
            margin-bottom: 1rem;
            display: flex;
            align-items: center;
            gap: .5rem;
        }

        .rp-chart-title i { color: var(--rp-primary); }

        .rp-search {
            position: relative;
            max-width: 300px;
        }
        .rp-search input {
            width: 100%;
            padding: .5rem .75rem .5rem 2.25rem;
            border: 1px solid var(--rp-border);
            border-radius: 10px;
            font-size: .875rem;
        }
        .rp-search .fa-search {
            position: absolute;
            left: .75rem;
            top: 50%;
            transform: translateY(-50%);
            color: var(--rp-text-muted);
            pointer-events: none;
        }

        /* Compliance Card */
        .rp-compliance-card {
            background: var(--rp-card-bg);
            border-radius: var(--rp-radius);
            padding: 1.25rem;
            box-shadow: var(--rp-shadow);
            margin-bottom: 1.5rem;
        }

        .rp-compliance-bar {
            height: 12px;
            background: var(--rp-border);
            border-radius: 6px;
            overflow: hidden;
            margin: .75rem 0;
            display: flex;
        }

        .rp-compliance-segment {
            height: 100%;
            transition: width .6s ease;
        }

        .rp-compliance-segment--compliant { background: var(--rp-success); }
        .rp-compliance-segment--in-progress { background: var(--rp-info); }
        .rp-compliance-segment--non-compliant { background: var(--rp-danger); }
        .rp-compliance-segment--expired { background: var(--rp-trend-orange, #F59E0B); }

        .rp-compliance-legend {
            display: flex;
            flex-wrap: wrap;
            gap: 1rem;
            font-size: .8rem;
            color: var(--rp-text-muted);
        }

        .rp-legend-item {
            display: flex;
            align-items: center;
            gap: .35rem;
        }

        .rp-legend-dot {
            width: 10px;
            height: 10px;
            border-radius: 50%;
        }

        .rp-legend-dot--compliant { background: var(--rp-success); }
        .rp-legend-dot--in-progress { background: var(--rp-info); }
        .rp-legend-dot--non-compliant { background: var(--rp-danger); }
        .rp-legend-dot--expired { background: var(--rp-trend-orange, #F59E0B); }

        /* Table Section */
        .rp-table-section {
            background: var(--rp-card-bg);
            border-radius: var(--rp-radius);
            padding: 1.25rem;
            box-shadow: var(--rp-shadow);
        }

        .rp-table-header {
            display: flex;
            justify-content: space-between;
            align-items: center;
            margin-bottom: 1rem;
            flex-wrap: wrap;
            gap: .75rem;
        }

        .rp-table-header h5 {
            margin: 0;
            font-weight: 600;
            color: var(--rp-text);
        }

        .table-responsive {
            overflow-x: auto;
        }

        .table {
            width: 100%;
            border-collapse: collapse;
            font-size: .875rem;
        }

        .table th,
        .table td {
            padding: .65rem .75rem;
            text-align: left;
            border-bottom: 1px solid var(--rp-border);
            vertical-align: middle;
        }

        .table thead th {
            background: var(--rp-bg);
            font-weight: 600;
            color: var(--rp-text-muted);
            text-transform: uppercase;
            font-size: .7rem;
            letter-spacing: .02em;
            white-space: nowrap;
        }

        .table tbody tr:hover {
            background: var(--rp-primary-light);
        }

        .btn {
            display: inline-flex;
            align-items: center;
            padding: .6rem 1.2rem;
            border: none;
            border-radius: 12px;
            font-weight: 600;
            font-size: .9rem;
            cursor: pointer;
            transition: .3s;
            text-decoration: none;
            gap: .4rem;
        }

        .btn-primary {
            background: linear-gradient(135deg, var(--rp-primary) 0%, var(--rp-primary-dark) 100%);
            color: white;
        }

        .btn-primary:hover {
            transform: translateY(-2px);
            box-shadow: 0 10px 20px rgba(123, 26, 179, .3);
        }

        .btn-info {
            background: var(--rp-info);
            color: white;
        }
        .btn-info:hover {
            transform: translateY(-1px);
            box-shadow: 0 6px 14px rgba(0,0,0,.15);
        }

        .btn-sm {
            padding: .4rem .75rem;
            font-size: .8rem;
        }

        /* Badges */
        .badge {
            padding: .25rem .6rem;
            border-radius: 999px;
            font-size: .72rem;
            font-weight: 600;
            display: inline-flex;
            align-items: center;
            gap: .3rem;
            white-space: nowrap;
        }

        .badge--success { background: rgba(16,185,129,.15); color: var(--rp-success); }
        .badge--info { background: rgba(59,130,246,.15); color: var(--rp-info); }
        .badge--danger { background: rgba(239,68,68,.15); color: var(--rp-danger); }
        .badge--warning { background: rgba(245,158,11,.15); color: var(--rp-warning); }
        .badge--light { background: var(--rp-bg); color: var(--rp-text-muted); }
        .badge--secondary { background: #f1f3f5; color: #6c757d; }
        .badge--primary { background: var(--rp-primary-light); color: var(--rp-primary); }

        /* Trend Colors */
        .trend-up { color: var(--rp-success); font-weight: 600; }
        .trend-down { color: var(--rp-danger); font-weight: 600; }
        .trend-stable { color: var(--rp-text-muted); }
        .trend-new { color: var(--rp-primary); font-weight: 600; }
        .trend-new-orange { color: var(--rp-warning); font-weight: 600; }

        /* Valor Color */
        .valor--deducible { color: var(--rp-success); font-weight: 600; }
        .valor--deducible-parcial { color: var(--rp-warning); font-weight: 600; }
        .valor--noDeducible { color: var(--rp-danger); font-weight: 600; }
        .valor--pendiente { color: var(--rp-text-muted); font-weight: 600; }

        /* Dive-down */
        .dive-row {
            cursor: pointer;
        }
        .dive-row:hover td {
            background: var(--rp-primary-light);
        }

        .dive-details {
            display: none;
            background: #F8F4FC;
        }
        .dive-details.active {
            display: table-cell;
        }

        .dive-content {
            padding: 1rem;
        }

        .dive-content table {
            font-size: .8rem;
            margin-top: .5rem;
        }

        .dive-content th {
            background: #F0E6F6;
            font-weight: 600;
            font-size: .7rem;
            padding: .4rem .6rem;
        }

        .dive-content td {
            padding: .35rem .6rem;
        }

        /* Expand Icon */
        .expand-icon {
            display: inline-block;
            transition: transform .2s;
            color: var(--rp-primary);
            font-size: .75rem;
        }

        /* Modal */
        .modal {
            display: none;
            position: fixed;
            top: 0; left: 0; width: 100%; height: 100%;
            background: rgba(0,0,0,.5);
            z-index: 1050;
            align-items: center;
            justify-content: center;
        }

        .modal-dialog {
            width: 100%;
            max-width: 96vw;
            margin: 1rem;
            display: flex;
            align-items: center;
            justify-content: center;
        }

        .modal-content {
            background: white;
            border-radius: 12px;
            box-shadow: 0 10px 40px rgba(0,0,0,.2);
            width: 100%;
            max-height: 92vh;
            overflow-y: auto;
        }

        .modal-header {
            display: flex;
            justify-content: space-between;
            align-items: center;
            padding: 1.25rem;
            border-bottom: 1px solid var(--rp-border);
            background: linear-gradient(135deg, var(--rp-primary) 0%, var(--rp-primary-dark) 100%);
            color: white;
            border-radius: 12px 12px 0 0;
        }

        .modal-header h5 {
            margin: 0;
            font-weight: 600;
        }
        .modal-header .btn-close {
            background: none;
            border: none;
            color: white;
            font-size: 1.5rem;
            cursor: pointer;
            padding: 0;
            line-height: 1;
        }
        .modal:not(.show) .modal-header:after {
            content: '';
            position: absolute;
        }

        .modal-body {
            padding: 1.25rem;
            max-height: 62vh;
            overflow-y: auto;
        }

        .modal-footer {
            display: flex;
            justify-content: flex-end;
            gap: .75rem;
            padding: 1.25rem;
            border-top: 1px solid var(--rp-border);
        }

        .btn-secondary {
            background: #E2E8F0;
            color: var(--rp-text);
        }
        .btn-secondary:hover {
            background: #CBD5E1;
        }

        /* Import Result */
        .import-result {
            padding: .8rem;
            border-radius: 8px;
            margin-bottom: 1rem;
        }
        .import-result--success {
            background: rgba(16,185,129,.1);
            color: var(--rp-success);
            border: 1px solid rgba(16,185,129,.2);
        }
        .import-result--error {
            background: rgba(239,68,68,.1);
            color: var(--rp-danger);
            border: 1px solid rgba(239,68,68,.2);
        }
        .import-result--info {
            background: rgba(59,130,246,.1);
            color: var(--rp-info);
            border: 1px solid rgba(59,130,246,.2);
        }

        /* File Input */
        .file-input-label {
            display: flex;
            align-items: center;
            justify-content: center;
            gap: .5rem;
            padding: 1.5rem;
            border: 2px dashed var(--rp-border);
            border-radius: 12px;
            cursor: pointer;
            transition: border-color .2s, background .2s;
            margin-top: .5rem;
        }
        .file-input-label:hover {
            border-color: var(--rp-primary);
            background: var(--rp-primary-light);
        }
        .file-input-label input {
            display: none;
        }

        /* Info Box */
        .info-copy {
            display: flex;
            background: #F0E6F6;
            border: 1px solid #E0CEEC;
            border-radius: 8px;
            padding: .75rem 1rem;
            margin: 1rem 0;
            gap: .75rem;
            align-items: flex-start;
            font-size: .85rem;
            color: var(--rp-text);
        }
        .info-copy i {
            color: var(--rp-primary);
            margin-top: .15rem;
            flex-shrink: 0;
        }
        .info-copy strong {
            display: block;
            margin-bottom: .25rem;
        }

        dialog:not([open]) {
            display: none !important;
        }

        /* Responsive */
        @media (max-width: 768px) {
            .rp-kpi-grid {
                grid-template-columns: 1fr 1fr;
            }
            .table th, .table td {
                padding: .5rem .4rem;
                font-size: .8rem;
            }
        }
    </style>
");
            }
            );
            WriteLiteral("\r\n");
            // Written in the body, outside both sections, so the hidden request-verification field
            // lands wherever the layout renders the body; server-side anti-forgery validation
            // compares that field with its matching cookie.
            Write(Html.AntiForgeryToken());
            WriteLiteral("\r\n");
            // Registers the Scripts section; the delegate closes over cspNonce and, when the
            // layout renders the section, emits exactly one script element.
            DefineSection("Scripts", async() => {
                WriteLiteral("\r\n");
                // Opens a tag-helper scope for a script element written with both start and end
                // tags; the empty delegate is its child content, so the element has no inline
                // body. Begin replaces the shared execution context, and End restores it later, so
                // nothing else may use that field in between.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "9933984b67be501b4bd411fb0a14c5d929e8a815676ea53a4669eb3461eca3eb1", async() => {
                }
                );
                // The helpers are created and added to the same context in this order, and all of
                // them run against this one element; UrlResolutionTagHelper resolves app-relative
                // ~/ paths in URL attributes.
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                // ScriptNonceTagHelper joins the same element; the nonce attribute itself is
                // written explicitly further down, after all three helpers are in place.
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                // ScriptTagHelper's Src and AppendVersion must be assigned before RunAsync,
                // because the helpers read them while processing.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                // Src is taken from the shared static attribute, and the same attribute is also
                // recorded on the context alongside the element's other attributes.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_0.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_0);
                // With AppendVersion on, ScriptTagHelper adds a version query string derived from
                // the file's contents to src, so browsers fetch the script again when the file
                // changes.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                // Begins an attribute made of one value part; between Begin and End the value is
                // collected rather than written, and End adds the finished nonce attribute to the
                // context so the helpers see it.
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                // The single value part is cspNonce as captured by this delegate, with no prefix
                // text in front of it.
                AddHtmlAttributeValue("", 3398, cspNonce, 3398, 19, false);
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                // Runs every helper added above against the collected attributes; the output they
                // shape is only written to the page a few steps later.
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                // When no helper has replaced the element's content, the child content is executed
                // and used as it is; here that content is empty, so the element stays without a
                // body.
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                // Writes the finished script element, with its resolved src, version query and
                // nonce, into the section's output.
                Write(__tagHelperExecutionContext.Output);
                // Closes the scope and restores the previous execution context; skipping this
                // would leave the shared field pointing at this script element.
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n");
            }
            );
        }
        #pragma warning restore 1998
        /// <summary>
        /// These RazorInject properties are filled in by the view activator before ExecuteAsync
        /// runs, so they hold values during rendering despite the default! initialisers.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        /// <summary>
        /// Html is the helper behind the AntiForgeryToken call, so it must be set before the body
        /// runs.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
#nullable disable
        /// <summary>
        /// Holds the context of the element currently being processed; Begin and End on the scope
        /// manager swap it, so it is only meaningful between those calls.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
        private string __tagHelperStringValueBuffer;
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __backed__tagHelperScopeManager = null;
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __tagHelperScopeManager
        {
            get
            {
                // Created on first access and then reused, so every element on this page shares
                // one stack of scopes.
                if (__backed__tagHelperScopeManager == null)
                {
                    // The manager receives this page's StartTagHelperWritingScope and
                    // EndTagHelperWritingScope, so child content rendered inside a scope is
                    // buffered instead of going straight to the response.
                    __backed__tagHelperScopeManager = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager(StartTagHelperWritingScope, EndTagHelperWritingScope);
                }
                return __backed__tagHelperScopeManager;
            }
        }
        /// <summary>
        /// Each field holds the helper instance created for the current element; CreateTagHelper
        /// replaces them every time the Scripts section renders.
        /// </summary>
        private global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper;
        private global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;
        #pragma warning disable 0169
        /// <summary>
        /// Static and read-only, so one attribute instance is shared by every render of this page;
        /// the leading ~/ marks the path as app-relative, to be resolved against the application's
        /// base path when the script tag is processed.
        /// </summary>
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/js/pages/personal/repse.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        #pragma warning restore 0169
    }
}
#pragma warning restore 1591
