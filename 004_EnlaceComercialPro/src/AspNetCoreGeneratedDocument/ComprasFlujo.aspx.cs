/*
 * Renders the purchasing approval flow page. The body sets ViewData, chooses the layout, reads the
 * request's nonce from HttpContext.Items and writes the antiforgery token. It also registers two
 * section delegates: Styles, holding the font link and the themed CSS, and Scripts, holding three
 * script tags. The layout invokes these delegates later, when it renders the sections, so the
 * Scripts closure keeps the cspNonce captured from the body. Each script tag is built in its own
 * tag-helper context, opened by Begin and closed by End on the shared scope manager.
 */
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Compras_Views_ComprasFlujo), @"mvc.1.0.view", @"/Modulos/Compras/Views/vistaComprasFlujo.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using System;
	using Microsoft.AspNetCore.Mvc;
	
	// The Identifier metadata links this class to the view path used in lookups, so a move or
	// rename of the view has to keep the two in step.
	[Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Compras/Views/ComprasFlujo.cshtml")]
	[global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
	#nullable restore
	internal sealed class Modulos_Compras_Views_ComprasFlujo : Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
	#nullable disable
	{
		#line hidden
		#pragma warning disable 1998

        /// <summary>
        /// These three static attributes are shared by every render of the page. Their src values
        /// are root-relative, so they resolve the same way at any request path.
        /// </summary>
        private static readonly Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "/js/flowbite.min.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        /// <summary>
        /// The second tag's src, loaded after the first script because the scripts are written in
        /// document order.
        /// </summary>
        private static readonly Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_1 = new Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "/js/Lucide.min.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        /// <summary>
        /// The third and last script source, written after the other two.
        /// </summary>
        private static readonly Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_2 = new Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "/js/Tailwind.min.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        #line hidden
        #pragma warning restore 1998
            /// <summary>
            /// Holds the context of the script tag being built; Begin replaces it and End restores
            /// whatever context was open before.
            /// </summary>
            private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
            private string __tagHelperStringValueBuffer;
            /// <summary>
            /// Starts as null and is created on first use, which happens in the Scripts section, so
            /// a render that never runs that section never builds it.
            /// </summary>
            private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __backed__tagHelperScopeManager = null;
            private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __tagHelperScopeManager
            {
                get
                {
                    if (__backed__tagHelperScopeManager == null)
                    {
                        // Passes the page's own writing-scope methods, so any child content of a
                        // tag is buffered apart from the main output until that tag is written.
                        __backed__tagHelperScopeManager = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager(StartTagHelperWritingScope, EndTagHelperWritingScope);
                    }
                    return __backed__tagHelperScopeManager;
                }
            }
            /// <summary>
            /// This field and the next two are reassigned for every script tag, because each
            /// CreateTagHelper call makes a fresh instance, so they only ever hold the latest tag's
            /// helpers.
            /// </summary>
            private global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper;
            private EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
            private global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;

        /// <summary>
        /// Runs the helpers added to a context; one runner is reused for all three tags.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();

        #pragma warning disable 1998
        /// <summary>
        /// Writes the page body and registers the two sections. The layout set below wraps this
        /// output and must render both Styles and Scripts, or Razor throws because a defined
        /// section was left unrendered.
        /// </summary>
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            // ViewData is shared with the layout, which runs after this body, so values set here
            // are already in place when the layout reads them.
            ViewData["Modulo"] = "Compras";
            // Stored as a boxed bool, so any reader has to cast it back before using it.
            ViewData["EsModuloPrincipal"] = false;
            // A bare layout name is looked up through the view engine's usual view locations.
            Layout = "_LayoutAuth";
            // If the key is missing or holds something other than a string, the as cast gives null
            // and ?? turns it into an empty string. In that case each script tag is still written,
            // as nonce="", rather than failing.
            var cspNonce = (Context.Items["CSP-Nonce"] as string) ?? "";
            WriteLiteral("\r\n    ");
            // This delegate runs only when the layout calls RenderSection for Styles, so its
            // output appears wherever the layout places that call.
            DefineSection("Styles", async() => {
                // Loads the Inter font from Google Fonts, so the browser must be able to reach
                // that host for the font to appear; otherwise the body falls back to sans-serif.
                WriteLiteral("\r\n    <!-- Google Fonts - Inter -->\r\n    <link href=\"https://fonts.googleapis.com/css2?family=Inter:wght@300;400;500;600;700&display=swap\" rel=\"stylesheet\">\r\n\r\n");
                // The :root variables hold the light theme. A .neo-dark ancestor overrides only
                // the surface, text, shadow, primary, success and sidebar values. Warning, error,
                // info, request and the radii keep their light values in dark mode. For example,
                // .dot-success inside .neo-dark uses #48bb78, but .dot-pending still uses #3182CE
                // from --color-info. The status dots map as follows: success to success, pending
                // to info, rejected to error, no-owner to warning, requested to request. The modal
                // overlay and the hover shadow in .sidebar-item:hover use fixed light colours that
                // the theme does not switch.
                WriteLiteral("\r\n    <style>\r\n        /* ===== Neomorphism Design System - Compras Flow ===== */\r\n        :root {\r\n            /* Light Mode Palette */\r\n            --neo-bg: #E0E5EC;\r\n            --neo-surface: #E0E5EC;\r\n            --neo-text: #4A5568;\r\n            --neo-text-muted: #718096;\r\n\r\n            /* Shadows Light */\r\n            --shadow-light: #ffffff;\r\n            --shadow-dark: #a3b1c6;\r\n\r\n            /* Accents */\r\n            --color-success: #38A169;\r\n            --color-warning: #DD6B20;\r\n            --color-error: #E53E3E;\r\n            --color-info: #3182CE;\r\n            --color-primary: #3182CE;\r\n            --color-request: #A855F7;\r\n\r\n            /* Dimensions */\r\n            --neo-radius: 20px;\r\n            --neo-radius-sm: 12px;\r\n\r\n            /* Sidebar Colors */\r\n            --sidebar-gradient-start: #1e3a8a;\r\n            --sidebar-gradient-end: #1e40af;\r\n            --sidebar-bg: var(--sidebar-gradient-start);\r\n        }\r\n\r\n        .neo-dark {\r\n            /* Dark Mode Palette \"Soft Dark\" */\r\n            --neo-bg: #1f2937;\r\n            --neo-surface: #1f2937;\r\n            --neo-text: #f3f4f6;\r\n            --neo-text-muted: #9ca3af;\r\n\r\n            /* Shadows Dark - Subtle & Premium */\r\n            --shadow-light: #2b3544;\r\n            --shadow-dark: #151c26;\r\n\r\n            /* Adjusted Accents for Dark Mode */\r\n            --color-primary: #63b3ed;\r\n            --color-success: #48bb78;\r\n\r\n            /* Deeper Sidebar for Dark Mode */\r\n            --sidebar-gradient-start: #111827;\r\n            --sidebar-gradient-end: #111827;\r\n            --sidebar-bg: var(--sidebar-gradient-start);\r\n        }\r\n\r\n        /* Base Styles */\r\n        body {\r\n            background-color: var(--neo-bg);\r\n            color: var(--neo-text);\r\n            font-family: \'Inter\', sans-serif;\r\n            overflow-x: hidden;\r\n            transition: background-color 0.3s ease, color 0.3s ease;\r\n        }\r\n\r\n        /* Neumorphic Utility Classes */\r\n        .neo-card {\r\n            background: var(--neo-surface);\r\n            border-radius: var(--neo-radius);\r\n            box-shadow: 9px 9px 16px var(--shadow-dark),\r\n                -9px -9px 16px var(--shadow-light);\r\n            border: 1px solid rgba(255, 255, 255, 0.05);\r\n            transition: all 0.2s ease;\r\n        }\r\n\r\n        .neo-card-sm {\r\n            background: var(--neo-surface);\r\n            border-radius: var(--neo-radius-sm);\r\n            box-shadow: 5px 5px 10px var(--shadow-dark),\r\n                -5px -5px 10px var(--shadow-light);\r\n        }\r\n\r\n        .neo-inset {\r\n            background: var(--neo-surface);\r\n            border-radius: var(--neo-radius-sm);\r\n            box-shadow: inset 5px 5px 10px var(--shadow-dark),\r\n                inset -5px -5px 10px var(--shadow-light);\r\n        }\r\n\r\n        .neo-btn {\r\n            background: var(--neo-surface);\r\n            border-radius: var(--neo-radius-sm);\r\n            box-shadow: 5px 5px 10px var(--shadow-dark),\r\n                -5px -5px 10px var(--shadow-light);\r\n            transition: all 0.2s ease;\r\n            border: 1px solid transparent;\r\n        }\r\n\r\n        .neo-btn:hover {\r\n            transform: translateY(-2px);\r\n            box-shadow: 8px 8px 15px var(--shadow-dark),\r\n                -8px -8px 15px var(--shadow-light);\r\n        }\r\n\r\n        .neo-btn:active {\r\n            transform: translateY(0);\r\n            box-shadow: inset 2px 2px 5px var(--shadow-dark),\r\n                inset -2px -2px 5px var(--shadow-light);\r\n        }\r\n\r\n        /* Modal Styles */\r\n        .neo-modal-content {\r\n            background: var(--neo-surface);\r\n            box-shadow: 25px 25px 50px var(--shadow-dark), -25px -25px 50px var(--shadow-light);\r\n        }\r\n\r\n        /* Overlay */\r\n        .modal-overlay {\r\n            background: rgba(224, 229, 236, 0.7);\r\n        }\r\n\r\n        /* Badges */\r\n        .neo-badge {\r\n            padding: 0.25rem 0.75rem;\r\n            border-radius: 9999px;\r\n            font-size: 0.75rem;\r\n            font-weight: 700;\r\n            letter-spacing: 0.05em;\r\n            box-shadow: 2px 2px 5px var(--shadow-dark), -2px -2px 5px rgba(255, 255, 255, 0.4);\r\n        }\r\n\r\n        /* Custom Scrollbar */\r\n        ::-webkit-scrollbar {\r\n            width: 8px;\r\n            height: 8px;\r\n        }\r\n\r\n        ::-webkit-scrollbar-track {\r\n            background: var(--neo-bg);\r\n        }\r\n\r\n        ::-webkit-scrollbar-thumb {\r\n            background: var(--neo-text-muted);\r\n            border-radius: 4px;\r\n            border: 2px solid var(--neo-bg);\r\n        }\r\n\r\n        /* Navbar & Sidebar Active States */\r\n        .sidebar-item-active {\r\n            background: var(--neo-bg) !important;\r\n            box-shadow: inset 4px 4px 8px var(--shadow-dark),\r\n                inset -4px -4px 8px var(--shadow-light);\r\n            color: #1677FF !important;\r\n        }\r\n\r\n        .neo-dark .sidebar-item-active {\r\n            color: #3b82f6 !important;\r\n        }\r\n\r\n        .sidebar-item:hover {\r\n            background: var(--neo-bg);\r\n            box-shadow: 3px 3px 6px var(--shadow-dark), -3px -3px 6px #ffffff;\r\n            color: #1677FF !important;\r\n        }\r\n\r\n        .neo-dark .sidebar-item:hover {\r\n            color: #3b82f6 !important;\r\n        }\r\n\r\n        /* Input & Focus Styles */\r\n        input:focus,\r\n        select:focus,\r\n        textarea:focus {\r\n            outline: none;\r\n            box-shadow: inset 2px 2px 5px var(--shadow-dark),\r\n                inset -2px -2px 5px var(--shadow-light);\r\n        }\r\n\r\n        /* Toggle Knob & Transitions */\r\n        .dot {\r\n            transition: transform 0.3s cubic-bezier(0.4, 0, 0.2, 1), background-color 0.3s ease;\r\n            box-shadow: 2px 2px 4px var(--shadow-dark), -2px -2px 4px #ffffff;\r\n        }\r\n\r\n        /* Status Dots & Legend */\r\n        .flow-dot {\r\n            height: 0.75rem;\r\n            width: 0.75rem;\r\n            border-radius: 9999px;\r\n            display: inline-block;\r\n        }\r\n\r\n        .dot-success {\r\n            background-color: var(--color-success);\r\n            box-shadow: 0 0 8px rgba(56, 161, 105, 0.6);\r\n        }\r\n\r\n        .dot-pending {\r\n            background-color: var(--color-info);\r\n            box-shadow: 0 0 8px rgba(49, 130, 206, 0.6);\r\n        }\r\n\r\n        .dot-rejected {\r\n            background-color: var(--color-error);\r\n            box-shadow: 0 0 8px rgba(229, 62, 62, 0.6);\r\n        }\r\n\r\n        .dot-no-owner {\r\n            background-color: var(--color-warning);\r\n        }\r\n\r\n        .dot-requested {\r\n            background-color: var(--color-request);\r\n        }\r\n\r\n        .neo-dark nav.neo-card {\r\n            background-color: #111827 !important;\r\n            box-shadow: 0 4px 6px -1px rgb(0 0 0 / 0.3), 0 2px 4px -2px rgb(0 0 0 / 0.3);\r\n            border-bottom: 1px solid #374151;\r\n        }\r\n\r\n        .sidebar-item.sidebar-item-active i svg {\r\n            transform: scale(1.1);\r\n            transition: transform 0.2s;\r\n        }\r\n\r\n        .sidebar-item i svg {\r\n            transition: transform 0.2s;\r\n        }\r\n    </style>\r\n");
            }
            );
            WriteLiteral(@"

    <!-- Sidebar Toggle Script (Removed for layout consistency) -->
    <script>
        // function toggleSidebar() ... deleted
    </script>

");
            // Writes a hidden form field with a request token, named __RequestVerificationToken by
            // default, and sets the matching cookie. A later POST that carries the field can then
            // pass antiforgery validation. It is written into the body, outside both sections.
            Write(Html.AntiForgeryToken());
            // Runs when the layout renders Scripts. It emits the three scripts in a fixed order,
            // and scripts without async or defer execute in that order.
            DefineSection("Scripts", async() => {
                WriteLiteral("\r\n    ");
                // Opens a new context for a script element with both a start and an end tag. Its
                // body delegate is empty because the tag has no inner content. The string is just
                // a unique key for this tag.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "b213fe392aefff66a2572e469df71dc1180122b033628", async() => {
                }
                );
                // URL resolution rewrites ~/ paths; these src values start with /, so they pass
                // through unchanged.
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                // The nonce tag helper is added before the MVC script helper, and the runner
                // applies the helpers in their Order.
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                // The MVC script helper reads Src and AppendVersion to produce the final src
                // attribute.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                // Src comes from the shared static attribute, which is also added below so that it
                // appears in the output.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_0.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_0);
                // Adds a v= query parameter holding a hash of the file's contents, such as
                // /js/flowbite.min.js?v=<hash>. Browsers then fetch the file again whenever its
                // contents change. No version is added if the file is not found under the web
                // root.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                // Builds the nonce attribute from exactly one value part, the cspNonce captured
                // when the body ran.
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                // Passing false for the literal flag makes the nonce HTML-encoded when it is
                // written into the attribute.
                AddHtmlAttributeValue("", 2899, cspNonce, 2899, 3, false);
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                // Lets each helper rewrite the tag's attributes and output before it is written.
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                // Only if no helper has set the content does this run the empty body delegate to
                // fill it. Without that step the content would stay unset.
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                // Writes the finished element: start tag, attributes, content and end tag.
                Write(__tagHelperExecutionContext.Output);
                // Closes this tag's context and restores the previous one, so the next Begin
                // starts from a clean state.
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n    ");
                // Same steps for the second script: a fresh context, fresh helpers, the same nonce
                // and version stamping.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "b213fe392aefff66a2572e469df71dc1180122b035446", async() => {
                }
                );
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_1.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_1);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                // Uses the same cspNonce as the first tag, so all three scripts share one nonce
                // per request.
                AddHtmlAttributeValue("", 2900, cspNonce, 2900, 3, false);
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n    ");
                // Same steps for the third script; it runs last, after the two scripts above.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "b213fe392aefff66a2572e469df71dc1180122b037257", async() => {
                }
                );
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_2.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_2);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                // Again the same per-request nonce; a single empty value from the lookup above
                // would leave all three tags with nonce="".
                AddHtmlAttributeValue("", 2901, cspNonce, 2901, 3, false);
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                // Trailing whitespace before the section closes; the section delegate returns once
                // all three tags are written.
                WriteLiteral("\r\n    ");
            }
            );
        }
        #pragma warning restore 1998
        /// <summary>
        /// These injected properties start as null through default! and are filled by the view
        /// activator before ExecuteAsync runs. The page therefore only works when the view engine
        /// activates it.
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
        /// The HTML helper is what writes the antiforgery token in the body; it is only usable once
        /// activation has contextualized it for the current request.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
