#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Contabilidad_Views_Contabilizacion), @"mvc.1.0.view", @"/Modulos/Contabilidad/Views/Contabilizacion.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line default
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Antiforgery;
    using Microsoft.AspNetCore.Html;
    using Microsoft.AspNetCore.Http;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
#nullable restore
#line 2 "C:\Users\Administrador\Desktop\Git HUB\Enlace_Comercial_Pro\EnlaceComercialPro\Modulos\Contabilidad\Views\Contabilizacion.cshtml"
using Microsoft.AspNetCore.Authorization;

#line default
#line hidden
#nullable disable
#nullable restore
#line 3 "C:\Users\Administrador\Desktop\Git HUB\Enlace_Comercial_Pro\EnlaceComercialPro\Modulos\Contabilidad\Views\Contabilizacion.cshtml"

#line default
#line hidden
#nullable disable
#nullable restore
#line 4 "C:\Users\Administrador\Desktop\Git HUB\Enlace_Comercial_Pro\EnlaceComercialPro\Modulos\Contabilidad\Views\Contabilizacion.cshtml"
using EnlaceComercialPro.TagHelpers;

#line default
#line hidden
#nullable disable
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Contabilidad/Views/Contabilizacion.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Modulos_Contabilidad_Views_Contabilizacion : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("href", "~/css/modulo.css", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_1 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("rel", new global::Microsoft.AspNetCore.Html.HtmlString("stylesheet"), global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_2 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/js/modulo.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_3 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/js/contabilizacion.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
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
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.LinkTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper;
        private global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;
        #pragma warning disable 1998
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line 5 "C:\Users\Administrador\Desktop\Git HUB\Enlace_Comercial_Pro\EnlaceComercialPro\Modulos\Contabilidad\Views\Contabilizacion.cshtml"
  
    ViewData["ModuleKey"] = "Conta";
    ViewData["LogoAsset"] = "/Logo/correos-mexico.png";
    ViewData["Title"] = "Contabilizaci\u00F3n \u00B7 Enlace Comercial Pro";
    Layout = "_Content";
    var nonce = Context.Items["CspNonce"] as string ?? "";

#line default
#line hidden
#nullable disable
            WriteLiteral("\r\n");
#nullable restore
#line 14 "C:\Users\Administrador\Desktop\Git HUB\Enlace_Comercial_Pro\EnlaceComercialPro\Modulos\Contabilidad\Views\Contabilizacion.cshtml"
 DefineSection("Head", async () => { 

#line default
#line hidden
#nullable disable
            WriteLiteral("\r\n    ");
            __tagHelperExecutionContext = __tagHelperScopeManager.Begin("link", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagOnly, "3268f95be3d909c2df13f1aec86269cd652f01518232", async() => {
            }
            );
            __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
            __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
            __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.LinkTagHelper>();
            __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper);
            __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper.Href = (string)__tagHelperAttribute_0.Value;
            __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_0);
            __tagHelperExecutionContext.AddHtmlAttribute(__tagHelperAttribute_1);
            __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper.AppendVersion = true;
            __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
            await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
            if (!__tagHelperExecutionContext.Output.IsContentModified)
            {
                await __tagHelperExecutionContext.SetOutputContentAsync();
            }
            Write(__tagHelperExecutionContext.Output);
            __tagHelperExecutionContext = __tagHelperScopeManager.End();
            WriteLiteral("\r\n");
#nullable restore
#line 16 "C:\Users\Administrador\Desktop\Git HUB\Enlace_Comercial_Pro\EnlaceComercialPro\Modulos\Contabilidad\Views\Contabilizacion.cshtml"
}
);

#line default
#line hidden
#nullable disable
            WriteLiteral("\r\n");
#nullable restore
#line 18 "C:\Users\Administrador\Desktop\Git HUB\Enlace_Comercial_Pro\EnlaceComercialPro\Modulos\Contabilidad\Views\Contabilizacion.cshtml"
Write(Html.AntiForgeryToken());

#line default
#line hidden
#nullable disable
            WriteLiteral("\r\n");
            WriteLiteral("<link href=\"");
#nullable restore
#line 19 "C:\Users\Administrador\Desktop\Git HUB\Enlace_Comercial_Pro\EnlaceComercialPro\Modulos\Contabilidad\Views\Contabilizacion.cshtml"
Write(ViewBag.ModuleAsset ?? "");

#line default
#line hidden
#nullable disable
            WriteLiteral("\" rel=\"stylesheet\">\r\n");
            WriteLiteral("<style");
            BeginWriteAttribute("nonce", " nonce=\"", 540, "\"", 548, 1);
            WriteAttributeValue("", 548, nonce, 548, 0, false);
            EndWriteAttribute();
            WriteLiteral(@">
        .card__cuentas__subtitle { margin: -12px 0 0; color: var(--text-muted); font-size: 13px; padding: 0 16px 14px; }
        .moduloL__box ol, .moduloL__box ul { margin: 0; padding-left: 1.2em; font-size: 13px; color: var(--text-muted); }
        .moduloL__box li { margin: 4px 0; }
        .moduloL__box code { background: var(--card-row); padding: 2px 6px; border-radius: 4px; font-size: 12px; color: var(--accent); }
        .moduloL__box strong { color: var(--text); }
    </style>
    <style");
            BeginWriteAttribute("nonce", " nonce=\"", 728, "\"", 742, 1);
#nullable restore
#line 25 "C:\Users\Administrador\Desktop\Git HUB\Enlace_Comercial_Pro\EnlaceComercialPro\Modulos\Contabilidad\Views\Contabilizacion.cshtml"
WriteAttributeValue("", 735, nonce, 735, 7, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(">\r\n        /* ── Page layout ────────────────────────────────────── */\r\n        .conta-layout {\r\n            display              : grid;\r\n            grid-template-columns: 440px 1fr;\r\n            gap                  : 24px;\r\n            flex               : 1;\r\n            min-height         : 0;\r\n            align-items        : start;\r\n        }\r\n        @media (max-width: 820px) { .conta-layout { grid-template-columns: 1fr; } }\r\n\r\n        /* ── Drag & drop zone ───────────────────────────────── */\r\n        .upload-zone {\r\n            border           : 2px dashed var(--card-border);\r\n            border-radius    : 14px;\r\n            padding          : 36px 24px;\r\n            display          : flex;\r\n            flex-direction   : column;\r\n            align-items      : center;\r\n            gap              : 12px;\r\n            cursor           : pointer;\r\n            background       : var(--input-bg);\r\n            transition       : border-color .2s, background .2s;\r\n            user-select      : none;\r\n            text-align       : center;\r\n        }\r\n        /* El label wrapper ocupa el mismo area — el click abre el input.\r\n           Esto es mas robusto que tener un div[for] + input pequeno. */\r\n        .upload-zone__label { display: block; cursor: pointer; }\r\n        .upload-zone:hover,\r\n        .upload-zone.drag-over   { border-color: var(--accent); background: var(--accent-soft); }\r\n        .upload-zone.has-files   { border-style: solid; border-color: var(--accent); background: var(--accent-soft); }\r\n        .upload-zone__icon { font-size: clamp(2.25rem, 3.5vw, 3.25rem); color: var(--accent); }\r\n        .upload-zone__text { font-size: clamp(.95rem, 1vw + .7rem, 1.1rem); font-weight: 600; color: var(--text); }\r\n        .upload-zone__hint { font-size: clamp(.78rem, .5vw + .7rem, .85rem); color: var(--text-muted); }\r\n\r\n        /* ── File list ──────────────────────────────────────── */\r\n        .file-list          { list-style: none; margin: 4px 0 0; padding: 0; display: flex; flex-direction: column; gap: 6px; max-height: 220px; overflow-y: auto; }\r\n        .file-item          { display: flex; align-items: center; justify-content: space-between; gap: 10px; background: var(--card-row); border: 1px solid var(--card-border); border-radius: 7px; padding: 6px 12px; font-size: 13px; }\r\n        .file-item__name    { flex: 1; display: flex; align-items: center; gap: 6px; overflow: hidden; }\r\n        .file-item__name i  { color: var(--accent); flex-shrink: 0; }\r\n        .file-item__size    { font-size: 11px; color: var(--text-muted); flex-shrink: 0; }\r\n        .file-item__remove  { background: none; border: none; cursor: pointer; color: var(--text-muted); padding: 2px; line-height: 1; flex-shrink: 0; }\r\n        .file-item__remove:hover { color: var(--danger, #ef4444); }\r\n\r\n        /* ── Right side panel ──────────────────────────────────── */\r\n        .conta-right { display: flex; flex-direction: column; gap: 16px; }\r\n\r\n        /* Status card */\r\n        .conta-status-inner {\r\n            padding          : 16px 20px;\r\n            display          : flex;\r\n            gap              : 14px;\r\n            align-items      : flex-start;\r\n        }\r\n        .conta-idle {\r\n            padding          : 32px 20px;\r\n            text-align       : center;\r\n            color            : var(--text-muted);\r\n            font-size        : 13px;\r\n            display          : flex;\r\n            flex-direction   : column;\r\n            gap              : 10px;\r\n        }\r\n        .conta-loading {\r\n            padding          : 28px 20px;\r\n            display          : flex;\r\n            flex-direction   : column;\r\n            align-items      : center;\r\n            gap              : 12px;\r\n            color            : var(--text-muted);\r\n            font-size        : 13px;\r\n        }\r\n\r\n        /* Spinner */\r\n        .spinner {\r\n            width            : 20px; height: 20px;\r\n            border           : 3px solid var(--card-border);\r\n            border-top-color : var(--accent);\r\n            border-radius    : 50%;\r\n            animation        : spin .7s linear infinite;\r\n            flex-shrink      : 0;\r\n        }\r\n        @keyframes spin { to { transform: rotate(360deg); } }\r\n\r\n        /* Progress bar */\r\n        .progress {\r\n            height           : 6px;\r\n            background       : var(--card-border);\r\n            border-radius    : 3px;\r\n            overflow         : hidden;\r\n            width            : 80px;\r\n        }\r\n        .progress__bar {\r\n            height           : 100%;\r\n            background       : var(--accent);\r\n            border-radius    : 3px;\r\n            width            : 0%;\r\n            transition       : width .4s ease;\r\n        }\r\n\r\n        .conta-err,\r\n        .conta-done {\r\n            display          : flex;\r\n            gap              : 14px;\r\n            align-items      : flex-start;\r\n        }\r\n        .conta-err  { align-items: flex-start; }\r\n        .conta-err i, .conta-done i { font-size: clamp(1.6rem, 2vw, 2.2rem); margin-top: 1px; }\r\n\r\n        .conta-errors {\r\n            margin-top: 10px; padding-left: 0;\r\n            list-style: none; font-size: 12px; color: var(--text-muted);\r\n        }\r\n        .conta-errors li { padding: 3px 0; }\r\n        .conta-errors li::before { content: '\u2022 '; color: var(--accent); }\r\n\r\n        /* ── Results table ──────────────────────────────────── */\r\n        .card__cuentas__table\u002D\u002Dwrapper { overflow: auto; }\r\n        .card__cuentas__table thead th { font-size: clamp(.68rem, .35vw + .6rem, .78rem); }\r\n        .card__cuentas__table tbody td { font-size: clamp(.74rem, .4vw + .65rem, .84rem); }\r\n        .card__cuentas__table tbody td.mono { font-family: ui-monospace, monospace; }\r\n\r\n        /* ── Toolbar download button ────────────────────────── */\r\n        .cuentas__toolbar { gap: 10px; flex-wrap: wrap; }\r\n        .tbtn\u002D\u002Dsuccess {\r\n            background       : #16a34a; color: #fff;\r\n            border-color     : #16a34a;\r\n        }\r\n        .tbtn\u002D\u002Dsuccess:hover { background: #15803d; }\r\n        .tbtn:disabled { opacity: .5; cursor: not-allowed; }\r\n\r\n        /* ── Generate panel ─────────────────────────────────── */\r\n        .conta-generate-section {\r\n            margin-top   : 18px;\r\n            padding-top  : 18px;\r\n            border-top   : 1px solid var(--card-border);\r\n            display      : flex;\r\n            flex-direction: column;\r\n            gap          : 14px;\r\n        }\r\n        .conta-generate-section__title {\r\n            font-weight  : 700;\r\n            font-size    : clamp(.9rem, 1vw + .7rem, 1rem);\r\n            color        : var(--text);\r\n            display      : flex;\r\n            align-items  : center;\r\n            gap          : 8px;\r\n        }\r\n        .conta-btn-row {\r\n            display      : flex;\r\n            gap          : 8px;\r\n            flex-wrap    : wrap;\r\n        }\r\n        .tbtn--secondary {\r\n            flex         : 1;\r\n            justify-content: center;\r\n        }\r\n        .conta-progress-wrap {\r\n            margin-top   : 4px;\r\n        }\r\n        .conta-progress-label {\r\n            font-size    : 11px;\r\n            color        : var(--text-muted);\r\n            margin-bottom: 5px;\r\n            display      : flex;\r\n            justify-content: space-between;\r\n        }\r\n        .conta-progress-bar-wrap {\r\n            height       : 7px;\r\n            background   : var(--card-border);\r\n            border-radius: 99px;\r\n            overflow     : hidden;\r\n        }\r\n        .conta-progress-bar {\r\n            height       : 100%;\r\n            background   : var(--accent);\r\n            border-radius: 99px;\r\n            width        : 0%;\r\n            transition   : width .35s ease;\r\n        }\r\n        .conta-progress-bar--success {\r\n            background   : #22c55e;\r\n        }\r\n        .conta-progress-file {\r\n            font-size    : 12px;\r\n            color        : var(--text-muted);\r\n        }\r\n\r\n        /* ── Editable table rows ────────────────────────────── */\r\n        .cta-tabla tbody tr:hover { background: var(--accent-soft); }\r\n        .cta-tabla tbody tr.tiene-editados { background: rgba(249,115,22,0.07); }\r\n        .cta-tabla tbody tr.tiene-editados:hover { background: rgba(249,115,22,0.13); }\r\n        .cta-edit-btn {\r\n            background: none; border: none;\r\n            color: var(--accent); cursor: pointer;\r\n            padding: 2px 6px; border-radius: 4px;\r\n            font-size: 12px; opacity: 0;\r\n            transition: opacity .15s, background .15s;\r\n        }\r\n        .cta-tabla tbody tr:hover .cta-edit-btn { opacity: 1; }\r\n        .cta-edit-btn:hover { background: var(--accent); color: #fff; }\r\n        .cta-indicador-editados {\r\n            display: inline-flex; align-items: center; gap: 4px;\r\n            font-size: 11px; color: #f97316; font-weight: 600;\r\n            margin-left: auto; padding: 4px 10px;\r\n            background: rgba(249, 115, 22, 0.1);\r\n            border: 1px solid rgba(249, 115, 22, 0.3);\r\n            border-radius: 99px;\r\n        }\r\n        /* ── Edit modal ─────────────────────────────────────── */\r\n        .cta-modal-overlay {\r\n            display: none; position: fixed; inset: ");
            WriteLiteral("0;\r\n            background: rgba(0,0,0,.55); z-index: 200;\r\n            align-items: center; justify-content: center;\r\n        }\r\n        .cta-modal-overlay.open { display: flex; }\r\n        .cta-modal {\r\n            background: var(--card); border-radius: 12px;\r\n            width: 100%; max-width: 500px; max-height: 88vh;\r\n            display: flex; flex-direction: column;\r\n            box-shadow: 0 20px 60px -10px #0008;\r\n        }\r\n        .cta-modal__header {\r\n            display: flex; align-items: center; justify-content: space-between;\r\n            padding: 14px 18px; border-bottom: 1px solid var(--card-border);\r\n        }\r\n        .cta-modal__title { font-weight: 700; font-size: clamp(.95rem, 1vw + .7rem, 1.05rem); }\r\n        .cta-modal__cerrar {\r\n            background: none; border: none; color: var(--text-muted);\r\n            font-size: 15px; cursor: pointer; padding: 4px 8px; border-radius: 6px;\r\n        }\r\n        .cta-modal__cerrar:hover { background: rgba(239,68,68,.12); color: #ef4444; }\r\n        .cta-modal__campo { margin-bottom: 14px; }\r\n        .cta-modal__label {\r\n            display: block; font-size: clamp(.72rem, .4vw + .65rem, .8rem);\r\n            font-weight: 600; color: var(--text-muted);\r\n            text-transform: uppercase; letter-spacing: .04em; margin-bottom: 5px;\r\n        }\r\n        .cta-modal__input {\r\n            width: 100%; padding: 9px 12px;\r\n            border-radius: 6px; border: 1px solid var(--card-border);\r\n            background: var(--input-bg); color: var(--text);\r\n            font-size: 14px; outline: none; transition: border-color .2s;\r\n        }\r\n        .cta-modal__input:focus { border-color: var(--accent); }\r\n        .cta-modal__footer {\r\n            display: flex; justify-content: flex-end; gap: 10px;\r\n            padding: 14px 18px; border-top: 1px solid var(--card-border);\r\n        }\r\n    </style>\r\n");
            WriteLiteral("\r\n");
            DefineSection("Scripts", async() => {
                WriteLiteral("\r\n");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "3268f95be3d909c2df13f1aec86269cd652f01518555", async() => {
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
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "3268f95be3d909c2df13f1aec86269cd652f01520763", async() => {
                }
                );
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_3.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_3);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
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
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
        #nullable disable
    }
}
#pragma warning restore 1591
