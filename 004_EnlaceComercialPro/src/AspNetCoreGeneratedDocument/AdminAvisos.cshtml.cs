/*
 * Renders the announcement administration page as a Razor page over a sequence of Aviso records.
 * ExecuteAsync sets the layout and view data and copies the model into a list once. It then writes
 * the header, an antiforgery field and one list row per announcement, choosing the row styling
 * from Activo and a priority pill from Prioridad. Each row carries its data twice: as a JSON
 * object on the edit button, and as separate id and title attributes on the delete button, for
 * page script to read. The stylesheet and script tags go into the Styles and Scripts sections
 * through tag helpers, and the script receives the request's nonce from Context.Items.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Plataforma_Views_AdminAvisos), @"mvc.1.0.view", @"/Modulos/Plataforma/Views/AdminAvisos.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Abstractions;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.Razor;
    using Microsoft.AspNetCore.Mvc.TagHelpers;
    using Microsoft.AspNetCore.Html;
    using EnlaceComercialPro;
    using EnlaceComercialPro.TagHelpers;
    using EnlaceComercialPro.Models;
    #nullable restore
#line (1,2)-(30,6) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
                using System.Text.Json;

#line default
#line hidden
#nullable disable
    /// <summary>
    /// Page class bound to IEnumerable&lt;Aviso&gt;; Model is that sequence and may be null, which
    /// ExecuteAsync handles before enumerating it.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Plataforma/Views/AdminAvisos.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed partial class Modulos_Plataforma_Views_AdminAvisos : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<IEnumerable<EnlaceComercialPro.Models.Aviso>>
    {
        /// <summary>
        /// Shared, immutable attribute instances reused on every render: rel for the stylesheet
        /// link, plus the app-relative paths that the link and script tag helpers resolve.
        /// </summary>
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("rel", new global::Microsoft.AspNetCore.Html.HtmlString("stylesheet"), global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_1 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("href", "~/css/admin-avisos.css", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_2 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/js/admin-avisos.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        /// <summary>
        /// Context of the element currently being processed; each Begin replaces it and each End
        /// restores the enclosing one, so every Begin must be paired with End before the next
        /// element starts.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
        /// <summary>
        /// Executes the tag helpers attached to a context and fills that context's output.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
        private string __tagHelperStringValueBuffer;
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __backed__tagHelperScopeManager = null;
        /// <summary>
        /// Created on first access with the page's writing-scope callbacks, so a render that
        /// reaches no tag helper never allocates one.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __tagHelperScopeManager
        {
            get
            {
                if (this.__backed__tagHelperScopeManager == null)
                {
                    this.__backed__tagHelperScopeManager = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager(StartTagHelperWritingScope, EndTagHelperWritingScope);
                }
                return this.__backed__tagHelperScopeManager;
            }
        }
        /// <summary>
        /// Fields hold only the latest instance; CreateTagHelper makes a fresh helper for each
        /// element, so no state carries over between elements.
        /// </summary>
        private global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.LinkTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper;
        private global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;
        #pragma warning disable 1998
        /// <summary>
        /// Writes the page body in document order; the Styles and Scripts lambdas are only
        /// registered here and run later, when the layout renders those sections.
        /// </summary>
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
#line (34,2)-(37,2) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"

    // Everything written below is placed into this layout's body.
    Layout = "~/Views/Shared/_Layout.cshtml";
    // Title and ActivePage travel in ViewData, which the layout shares with this page.
    ViewData["Title"] = "Avisos";
    ViewData["ActivePage"] = "AvisosPortal";
    // Nonce for the script tag; it falls back to an empty string when the item is missing or is
    // not a string, so the attribute write never receives null.
    string cspNonce = Context.Items["CspNonce"] as string ?? "";
    // Materialises the model once, so the emptiness check and the row loop do not enumerate it
    // twice; a null model becomes an empty list and renders only the empty-state message.
    List<Aviso> avL = Model?.ToList() ?? new List<Aviso>();
    // Builds the short preview text: null becomes empty, &amp; and &nbsp; are turned back into
    // characters, whitespace is trimmed, and text of 41 or more characters is cut to 40 plus
    // "...", so the result never exceeds 43 characters. A 50-character text yields its first 40
    // characters followed by "...", while text of exactly 40 comes back unchanged. Replace order
    // matters: "&amp;nbsp;" becomes "&nbsp;" after the first call and a space after the second,
    // and Trim then removes it. Being static, it captures no page state.
    static string TrAv(string? s)
    {
        var t = (s ?? "").Replace("&amp;", "&").Replace("&nbsp;", " ").Trim();
        if (t.Length <= 40) return t;
        return t.Substring(0, 40) + "...";
    }

#line default
#line hidden
#nullable disable
            // Registers the Styles section; its body writes one link element for admin-avisos.css
            // through the URL resolution and link tag helpers.
            DefineSection("Styles", async() => {
                WriteLiteral("\r\n");
                // Opens a tag helper scope for a self-closing link; the string is a unique id for
                // this element, and the empty lambda is its child content.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("link", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.SelfClosing, "3c7208527bb13fa886fce98e8a1e5f5e7d1dc18e5068ce7425722dcdbfcd2f749", async() => {
                }
                );
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.LinkTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper);
                // rel is passed through as a plain HTML attribute, not bound to any helper
                // property.
                __tagHelperExecutionContext.AddHtmlAttribute(__tagHelperAttribute_0);
                // Href is set on the link helper and also recorded as a tag helper attribute, so
                // it is available to the helpers and to the rendered output.
                __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper.Href = (string)__tagHelperAttribute_1.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_1);
                // With AppendVersion true, the link helper adds a version query string derived
                // from the file's contents, so browsers fetch the stylesheet again when it
                // changes.
                __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                // Runs the attached helpers; if none of them replaced the content, the element's
                // own child content is produced before the output is written.
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                // Ends the scope and restores the outer context; leaving it out would leave later
                // tag helper calls working on a finished element.
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n");
            }
            );
            // Static page header with the section title and subtitle.
            WriteLiteral("\r\n<div class=\"section-header\">\r\n    <div>\r\n        <div class=\"section-title\">Avisos del portal</div>\r\n        <div class=\"section-sub\">Comunicaciones que ven brokers y aseguradoras en el Portal cliente.</div>\r\n    </div>\r\n</div>\r\n\r\n");
#nullable restore
#line (157,10)-(157,22) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
// Writes the hidden antiforgery input holding the request verification token into the page,
// outside any form element, where page script can read it.
Write(Html.AntiForgeryToken());

#line default
#line hidden
#nullable disable
            // Opens the card and the list that receives one li per announcement.
            WriteLiteral(@"
<div class=""card"">
    <div class=""card-head none"">
        <div class=""card-title"">Listado de avisos</div>
    </div>
    <div class=""card-body"">
                    <ul class=""ent-list"">
");
#nullable restore
#line (165,13)-(169,9) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
                // With no announcements, a muted message is written and the loop below emits no
                // rows.
                if (!avL.Any())

                {

#line default
#line hidden
#nullable disable
            WriteLiteral("                    <p style=\"color: var(--ink-muted); margin: 0;\">No hay avisos. Agrega uno para el portal y para el inicio de cada usuario.</p>\r\n");
#nullable restore
#line (169,19)-(169,20) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
                }

#line default
#line hidden
#nullable disable
#nullable restore
#line (173,22)-(176,22) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
                        // One li per announcement, in the order the model supplied them.
                        foreach (var a in avL)
                        {

#line default
#line hidden
#nullable disable
            // The class attribute opens here and is closed in either branch: active rows keep only
            // ent-row and ent-row-link, while inactive ones also get ent-row-muted.
            WriteLiteral("                            <li class=\"ent-row ent-row-link");
            if (a.Activo)
            {
                WriteLiteral("\"");
            }
            else
            {
                WriteLiteral(" ent-row-muted\"");
            }
            WriteLiteral(">\r\n                                <div class=\"ent-meta\">\r\n                                    <span class=\"ent-name\">");
#nullable restore
#line (180,61)-(180,69) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
// Write HTML-encodes the title, so any markup in it shows as text.
Write(a.Titulo);

#line default
#line hidden
#nullable disable
            WriteLiteral("</span>\r\n                                    <span class=\"ent-sub\">");
#nullable restore
#line (181,60)-(181,93) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
// Preview goes through TrAv; because TrAv turns &amp; into & and Write encodes it again, an
// ampersand appears once in the page rather than as a doubled entity.
Write(TrAv(a.Contenido));

#line default
#line hidden
#nullable disable
            WriteLiteral("</span>\r\n                                </div>\r\n                                <div class=\"flex gap-2 align-center\">\r\n");
#nullable restore
#line (184,33)-(184,46) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
                                     // Priority 2 shows Alta and 1 shows Media; every other value,
                                     // including 0, negatives and anything above 2, shows Normal.
                                     // The dialog's select offers the same values 0 to 2.
                                     if (a.Prioridad == 2)
                                    {

#line default
#line hidden
#nullable disable
            // Alta uses the pill-b colour variant from the local styles.
            WriteLiteral("                                        <span class=\"pill pill-b\">Alta</span>\r\n");
#nullable restore
#line (186,39)-(187,44) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
                                    }
                                    else if (a.Prioridad == 1)
                                    {

#line default
#line hidden
#nullable disable
            // Media gets the warning colours both through its class and inline.
            WriteLiteral("                                        <span class=\"pill pill-warn\" style=\"background:var(--warn-bg);color:var(--warn-text);border-color:var(--warn-bdr);\">Media</span>\r\n");
#nullable restore
#line (189,39)-(192,36) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
                                    }
                                    else
                                    {

#line default
#line hidden
#nullable disable
            WriteLiteral("                                        <span class=\"pill\">Normal</span>\r\n");
#nullable restore
#line (192,43)-(193,38) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
                                    }

#line default
#line hidden
#nullable disable
            WriteLiteral("                                    <span class=\"ent-em\">");
#nullable restore
#line (194,59)-(194,104) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
// Formatted with the current culture, where the / and : in the pattern stand for that culture's
// date and time separators.
Write(a.FechaPublicacion.ToString("dd/MM/yyyy HH:mm"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</span>\r\n                                    <button type=\"button\"\r\n                                            class=\"cc-btn-edit\"\r\n                                            title=\"Abrir y editar\"\r\n                                            data-av=\"");
#nullable restore
#line (200,54)-(200,148) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
// Serialises the fields the edit dialog needs into data-av. By default System.Text.Json keeps the
// PascalCase names Id, Titulo, Contenido, Prioridad and Activo, and escapes HTML-sensitive
// characters. Write then HTML-encodes the JSON's double quotes, which keeps the double-quoted
// attribute intact, and the browser decodes them when the attribute is read.
Write(System.Text.Json.JsonSerializer.Serialize(new { a.Id, a.Titulo, a.Contenido, a.Prioridad, a.Activo }));

#line default
#line hidden
#nullable disable
            // Closes the data-av value before the aria-label attribute begins.
            WriteLiteral("\"");
            // aria-label is built from the literal Editar followed by the title, joined with a
            // single space; only the title part is HTML-encoded.
            BeginWriteAttribute("aria-label", "\r\n                                            aria-label=\"", 7412, "\"", 7445, 2);
            WriteAttributeValue("", 7425, "Editar", 7425, 6, true);
#nullable restore
#line (201,63)-(201,71) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
WriteAttributeValue(" ", 7431, a.Titulo, 7432, 13, false);

#line default
#line hidden
#nullable disable
            // Closes the aria-label attribute once all of its values have been written.
            EndWriteAttribute();
            // Ends the edit button and opens the delete button, whose data-av-id follows.
            WriteLiteral(@">
                                        <svg width=""14"" height=""14"" viewBox=""0 0 24 24"" fill=""none"" stroke=""none"">
                                            <path d=""M4 20h9M14.5 3.5a2.1 2.1 0 0 1 3 3L7 19l-4 1 1-4z"" stroke=""currentColor"" stroke-width=""1.5"" stroke-linejoin=""round"" />
                                        </svg>
                                    </button>
                                    <button type=""button"" class=""cc-btn-del"" title=""Eliminar aviso"" data-av-id=""");
#nullable restore
#line (204,192)-(204,198) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
// The delete button gets the id and the title as separate data attributes rather than as JSON.
Write(a.Id);

#line default
#line hidden
#nullable disable
            WriteLiteral("\" data-av-titulo=\"");
#nullable restore
#line (204,218)-(204,242) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
// Title is HTML-encoded, so quotes in it cannot end the attribute early.
Write(a.Titulo);

#line default
#line hidden
#nullable disable
            WriteLiteral("\"");
            // Same pattern as the edit label: the literal Eliminar, a space, then the encoded
            // title.
            BeginWriteAttribute("aria-label", " aria-label=\"", 8012, "\"", 8047, 2);
            WriteAttributeValue("", 8025, "Eliminar", 8025, 8, true);
#nullable restore
#line (204,260)-(204,268) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
WriteAttributeValue(" ", 8033, a.Titulo, 8034, 13, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            // Finishes the delete icon and button and closes the row for this announcement.
            WriteLiteral(">\r\n                                        <svg width=\"14\" height=\"14\" viewBox=\"0 0 24 24\" fill=\"none\" stroke=\"currentColor\">\r\n");
            WriteLiteral("                                        </svg>\r\n                                    </button>\r\n                                </div>\r\n                            </li>\r\n");
#nullable restore
#line (209,33)-(209,34) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
                        }

#line default
#line hidden
#nullable disable
            // Closes the list after the last row, or right after the empty-state message.
            WriteLiteral("                    </ul>\r\n");
            // Page-local styles for rows, buttons and pills, followed by the new-announcement
            // dialog. The dialog has a title input, a priority select whose values 0 to 2 match
            // the pills, and an active checkbox checked by default. A toolbar of ql- classed
            // controls sits above an empty container for the rich text content.
            WriteLiteral(@"    </div>
</div>

<style>
    .ent-row-link { cursor: pointer; }
    .ent-row-link:hover .ent-name { color: var(--primary); }
    .cc-wrap-table { overflow-x: auto; }
    .cc-table { width: 100%; border-collapse: collapse; font-size: 13px; min-width: 1020px; }
    .cc-table thead th {
        text-align: left;
        font-size: 10px;
        text-transform: uppercase;
        letter-spacing: .04em;
        color: var(--ink-muted);
        font-weight: 700;
        background: var(--table-head-bg);
        border-bottom: 2px solid var(--border);
        padding: 10px 14px;
        white-space: nowrap;
    }
    .cc-table thead th .sort-link {
        color: inherit;
        text-decoration: none;
        display: inline-flex;
        align-items: center;
        gap: 4px;
        cursor: pointer;
    }
    .cc-table thead th .sort-link:hover { color: var(--ink-strong); }
    .cc-table thead th .sort-arrow { font-size: 9px; }
    .cc-table thead th .sort-arrow.on { color: var(--primary); }
    .cc-table thead th input {
        width: 100%;
        min-width: 120px;
        padding: 6px 10px;
        border: 1px solid var(--border-s);
        border-radius: var(--radius-sm);
        font-size: 12px;
        background: var(--surface);
        color: var(--ink);
        font-family: var(--font-sans);
        margin-top: 6px;
        outline: none;
    }
    .cc-table thead th input:focus {
        border-color: var(--primary);
        box-shadow: 0 0 0 3px var(--primary-bg);
    }
    .cc-table tbody td {
        border-bottom: 1px solid var(--border-s);
        padding: 10px 14px;
        white-space: nowrap;
        color: var(--ink-2);
        vertical-align: middle;
    }
    .cc-table tbody tr:hover td { background: var(--bg-soft); }
    .cc-table tbody td:nth-last-child(3).acciones {
        min-width: 84px;
        text-align: right;
    }
    .cc-table td .pill {
        display: inline-block;
        padding: 3px 8px;
        border-radius: 99px;
        font-size: 10px;
        font-weight: 700;
        border: 1px solid var(--border);
        background: var(--bg-subtle);
        color: var(--ink-2);
        text-align: center;
        min-width: 74px;
    }
    .cc-table td .pill.pill-warn {
        background: var(--warn-bg);
        color: var(--warn-text);
        border-color: var(--warn-bdr);
    }
    .cc-table td .pill.pill-b {
        background: var(--primary-bg);
        color: var(--primary);
        border-color: var(--primary-bdr);
    }
    .cc-card-head {
        display: flex;
        align-items: center;
        justify-content: space-between;
        padding: 14px 16px;
        border-bottom: 1px solid var(--border);
        margin-bottom: 14px;
        flex-wrap: wrap;
        gap: 10px;
    }
    .cc-toolbar {
        display: flex;
        align-items: center;
        justify-content: space-between;
        gap: 12px;
        flex-wrap: wrap;
        padding-top: 4px;
    }
    .cc-legend {
        display: inline-flex;
        flex-wrap: wrap;
        align-items: center;
        gap: 14px;
        font-size: 11px;
        color: var(--ink-muted);
        font-weight: 400;
    }
    .cc-legend .item {
        display: inline-flex;
        align-items: center;
        gap: 5px;
    }
    .cc-legend .box {
        width: 10px;
        height: 10px;
        border-radius: 3px;
        display: inline-block;
        flex-shrink: 0;
    }
    .cc-legend .box.impago { background: rgb(255, 163, 163); border: 1px solid rgb(226, 75, 74); }
    .cc-legend .box.conpago { background: var(--primary-bg); border: 1px solid var(--primary-bdr); }
    .cc-btn-edit {
        display: inline-flex;
        align-items: center;
        justify-content: center;
        width: 28px;
        height: 28px;
        border-radius: var(--radius-sm);
        border: 1px solid var(--primary-bdr);
        background: var(--surface);
        color: var(--primary);
        cursor: pointer;
    }
    .cc-btn-edit:hover { background: var(--primary-bg); }
    .cc-btn-del {
        display: inline-flex;
        align-items: center;
        justify-content: center;
        width: 28px;
        height: 28px;
        border-radius: var(--radius-sm);
        border: 1px solid var(--danger-bdr);
        background: var(--surface);
        color: var(--danger);
        cursor: pointer;
        margin-left: 4px;
    }
    .cc-btn-del:hover:not(:disabled) { background: var(--danger-bg); }
    .cc-btn-del:disabled { opacity: .45; cursor: not-allowed; }
    .cc-muted { color: var(--ink-muted); font-size: 13px; }
    .cc-acciones-col {
        width: 88px;
        text-align: right;
    }
</style>

<!-- ===================== AddModalAv ===================== -->
<div id=""addModalAv"" class=""modal-overlay"">
    <div class=""modal-panel sm"">
        <div class=""modal-header"">
            <div class=""modal-title"">Nuevo aviso</div>
            <button type=""button"" class=""modal-x"" id=""cerrarAddAv"">&times;</button>
        </div>
        <div class=""modal-body"">
            <div class=""fg"">
                <label class=""fl"">Titulo</label>
                <input type=""text"" id=""txtTituloAv"" class=""fi"" placeholder=""Ej. Mantenimiento programado"" />
            </div>
            <div class=""sg"">
                <div class=""fg"">
                    <label class=""fl"">Prioridad</label>
                    <select id=""ddlPrioridadAv"" class=""fi"">
                        <option value=""0"">Normal</option>
                        <option value=""1"">Media</option>
                        <option value=""2"">Alta</option>
                    </select>
                </div>
                <div class=""fg"">
                    <label class=""fl"">Activo en portal</label>
                    <label style=""display:flex;align-items:center;gap:8px;font-size:13px;color:var(--ink-2);margin-top:10px;"">
                        <input type=""checkbox"" id=""chkActivoAv"" checked style=""accent-color:var(--primary);"" />
                        Mostrar el aviso en el Portal
                    </label>
                </div>
            </div>
            <div class=""fg"">
                <label class=""fl"">Contenido</label>
                <p style=""font-size:11px;color:var(--ink-muted);margin:0 0 8px;"">Herramientas solo en esta ventana (no en la tabla).</p>
                <div id=""avEditorToolbar"" class=""cc-quill-toolbar"" role=""toolbar"" aria-label=""Herramientas del texto"">
                    <span class=""ql-formats"">
                        <select id=""ql-font"" class=""ql-font"">
                            <option value=""arial"">Arial</option>
                            <option value=""artifakt"">Artifakt</option>
                            <option value=""courier"">Courier New</option>
                            <option value=""georgia"">Georgia</option>
                            <option value=""helvetica"" selected>Helvetica</option>
                            <option value=""tahoma"">Tahoma</option>
                            <option value=""times"">Times New Roman</opt");
            // Rest of the font list, then font sizes from 10px to 24px with 14px preselected, and
            // the bold and italic buttons.
            WriteLiteral(@"ion>
                            <option value=""verdana"">Verdana</option>
                        </select>
                        <select id=""ql-size"" class=""ql-size"">
                            <option value=""10px"">10</option>
                            <option value=""11px"">11</option>
                            <option value=""12px"">12</option>
                            <option value=""13px"">13</option>
                            <option value=""14px"" selected>14</option>
                            <option value=""16px"">16</option>
                            <option value=""18px"">18</option>
                            <option value=""20px"">20</option>
                            <option value=""24px"">24</option>
                        </select>
                    </span>
                    <span class=""ql-formats"">
                        <button type=""button"" class=""ql-bold"" title=""Negrita""></button>
                        <button type=""button"" class=""ql-italic"" title=""Cursiva""></button>
  ");
            // Underline, ordered and bullet list and link buttons, then the editor container with
            // a 180px minimum height.
            WriteLiteral("                      <button type=\"button\" class=\"ql-underline\" title=\"Subrayado\"></button>\r\n                    </span>\r\n                    <span class=\"ql-formats\">\r\n                        <button type=\"button\" class=\"ql-list\" value=\"ordered\" title=\"Lista numerada\"></button>\r\n                        <button type=\"button\" class=\"ql-list\" value=\"bullet\" title=\"Lista con viñetas\"></button>\r\n                    </span>\r\n                    <span class=\"ql-formats\">\r\n                        <button type=\"button\" class=\"ql-link\" title=\"Enlace web\"></button>\r\n                    </span>\r\n                </div>\r\n                <div id=\"avEditor\" style=\"background:var(--surface);border:1px solid var(--border-s);border-radius:0 0 var(--radius-sm) var(--radius-sm);font-size:13px;min-height:180px;\"></div>\r\n            </div>\r\n        </div>\r\n        <div class=\"modal-footer\">\r\n            <button type=\"button\"");
            // Cancel and save buttons, found by their ids cancelarAddAv and guardarAddAv.
            WriteLiteral(" class=\"btn btn-secondary\" id=\"cancelarAddAv\">Cancelar</button>\r\n            <button type=\"button\" class=\"btn btn-primary\" id=\"guardarAddAv\">Guardar</button>\r\n");
            WriteLiteral("        </div>\r\n    </div>\r\n</div>\r\n\r\n");
            // Registers the Scripts section; the layout decides where it is emitted, and the
            // script element gets a version suffix and a nonce attribute.
            DefineSection("Scripts", async() => {
                WriteLiteral("\r\n");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "815b603921659a2b493a17186bd8ad42fb31b6324c2590381a8408dfec05b495", async() => {
                }
                );
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                // The project's nonce helper and the standard script helper are attached to the
                // same element and run together in one RunAsync call.
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_2.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_2);
                // As with the stylesheet, the version suffix changes whenever admin-avisos.js
                // changes.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                // The nonce value comes from cspNonce, captured from ExecuteAsync; Begin, Add and
                // End must stay in this order so the value attaches to the current element.
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
#nullable restore
#line (141,25)-(141,41) "D:\Vs2022Pro\PORTAL\Modulos\Plataforma\Views\AdminAvisos.cshtml"
AddHtmlAttributeValue("", 3278, cspNonce, 3278, 15, false);

#line default
#line hidden
#nullable disable
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                // Output is written only after the nonce attribute has been added, so the emitted
                // script tag carries it.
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
        /// <summary>
        /// Services set by the view activator when the page is created, and unavailable before
        /// activation; Html is typed to the model sequence and supplies AntiForgeryToken above.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IJsonHelper Json { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IHtmlHelper<IEnumerable<EnlaceComercialPro.Models.Aviso>> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
