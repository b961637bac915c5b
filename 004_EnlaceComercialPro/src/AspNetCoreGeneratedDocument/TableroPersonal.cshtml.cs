/*
 * Renders the staff dashboard. It first works out six yes/no flags from the signed-in user's
 * claims. It then writes a grid of cards, each tagged with a 1 or 0 suffix from its flag, and
 * emits hidden panels only for the flags that are on. An administrative role turns every flag on;
 * otherwise each flag is an OR over permission tokens. Two named sections are registered for the
 * layout: Tabs, with a single active tab, and Scripts, with one script tag built through a chain
 * of tag helpers so its path is resolved and versioned and it carries the request's nonce. All
 * state lives in locals of ExecuteAsync that the section delegates capture, so the flags and nonce
 * must be computed before any markup or section reads them.
 */
#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Personal_Views_TableroPersonal), @"mvc.1.0.view", @"/Modulos/Personal/Views/TableroPersonal.cshtml")]

namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Linq;
    using System.Text.Encodings.Web;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
#line 1 "F:\SistemaSindicato\Modulos\Personal\Views\TableroPersonal.cshtml"
using System.Security.Claims;

#line default
#line hidden
    using Microsoft.AspNetCore.Mvc.Rendering;

    /// <summary>
    /// The identifier metadata ties this class to the view path under which the view engine finds
    /// it.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Personal/Views/TableroPersonal.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Modulos_Personal_Views_TableroPersonal : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        /// <summary>
        /// Holds the context of the tag helper element being built. Begin in the Scripts section
        /// sets it and End replaces it, so it only refers to the script element between those two
        /// calls.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
        private string __tagHelperStringValueBuffer;
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __backed__tagHelperScopeManager = null;
        /// <summary>
        /// Created on first access and wired to StartTagHelperWritingScope and
        /// EndTagHelperWritingScope, so Begin and End can redirect page output while an element's
        /// child content is captured.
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
        private global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper;
        /// <summary>
        /// Created anew on each render of the Scripts section and attached to the same element as
        /// the two script helpers.
        /// </summary>
        private global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;
        /// <summary>
        /// Static and read-only, so every render shares one src attribute instance. Its value is
        /// also copied into the ScriptTagHelper's Src before the helpers run.
        /// </summary>
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/js/personal/tablero-personal.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        #pragma warning disable 1998
        /// <summary>
        /// Runs once per request. It computes the flags, writes the body markup in document order
        /// and registers both sections, whose delegates run later when the layout renders them and
        /// still see these locals.
        /// </summary>
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
#line 1 "F:\SistemaSindicato\Modulos\Personal\Views\TableroPersonal.cshtml"
  
    Layout = "~/Views/Shared/_Layout.cshtml";
    // If the key is absent or holds a non-string, the as cast yields null and the nonce falls back
    // to an empty string instead of throwing.
    var cspNonce = (Context.Items["CspNonce"] as string) ?? "";
    // Set before any output, so the values are already in ViewData when the layout runs after this
    // body.
    ViewData["DashAction"]    = "TableroPersonal";
    ViewData["DashTargetId"]  = "tablero-dash-personal";

    // Only the first role claim is read, so a user with several roles is judged by whichever comes
    // first. A user with none gets an empty role that matches no administrative name.
    var rol  = User.Claims.FirstOrDefault(c => c.Type == ClaimTypes.Role)?.Value ?? "";
    // The p:tokens claim is one space-separated string. Splitting with empty entries removed and
    // then trimming turns "personal:rh  personal:editar" into two tokens. A missing claim gives an
    // empty array, so every non-admin check fails.
    var _tok = (User.Claims.FirstOrDefault(c => c.Type == "p:tokens")?.Value ?? "")
               .Split(' ', StringSplitOptions.RemoveEmptyEntries)
               .Select(t => t.Trim()).ToArray();
    // Three exact, case-sensitive role names count as administrative, and any of them bypasses
    // every token check below.
    bool _admin = rol == "Administrador" || rol == "Administrativo" || rol == "Administrativa";
    // This local function captures _admin and _tok. Contains uses plain string equality, so
    // "Personal:RH" would not match "personal:rh".
    bool ok(string t) => _admin || _tok.Contains(t);

    // Each card flag is an OR of tokens, and personal:rh alone opens four of them. Example: a
    // non-admin holding only personal:laboral gets cRet and cPass true and cRH, cBen, cCred and
    // cCump false.
    bool cRH   = ok("personal:rh")    || ok("personal:editar")    || ok("personal:acceso");
    bool cRet  = ok("personal:retardos") || ok("personal:rh")      || ok("personal:laboral");
    bool cBen  = ok("personal:rh")    || ok("personal:retardos");
    bool cPass = ok("personal:rh")    || ok("personal:laboral");
    bool cCred = ok("personal:nomina") || ok("personal:editar")    || ok("personal:acceso");
    // Birthdays depend on the single token personal:editar, which also opens cRH and cCred.
    bool cCump = ok("personal:editar");

#line default
#line hidden
#nullable disable
            WriteLiteral("\r\n");
#nullable restore
#line 12 "F:\SistemaSindicato\Modulos\Personal\Views\TableroPersonal.cshtml"
// Registers the Tabs section. Its only tab is marked active and aria-selected from the start.
DefineSection("Tabs", async() => {
    WriteLiteral("\r\n    <button class=\"tabs__tab in tab-primary is-active\" data-tab=\"secciones\" role=\"tab\" aria-selected=\"true\">\r\n        ");
    WriteLiteral("<img src=\"~/images/personal/tabs/secciones.gif\" class=\"tabs-title-icon icon-sm\" alt=\"\">\r\n        Secciones\r\n    </button>\r\n");
}
);
#nullable disable
            WriteLiteral("\r\n<div data-tabcontent=\"secciones\">\r\n    <!-- ===== SECCIONES ===== -->\r\n");
      WriteLiteral("    <div class=\"grid\">\r\n        <div class=\"popup-hitbox");
#nullable restore
#line 24 "F:\SistemaSindicato\Modulos\Personal\Views\TableroPersonal.cshtml"
                                 // The flag is written directly after the class name with no
                                 // space, so the class becomes popup-hitbox1 or popup-hitbox0. The
                                 // card itself is always emitted; only this suffix reflects
                                 // access.
                                 Write(cRH ? 1 : 0);

#line default
#line hidden
#nullable disable
      WriteLiteral(@" js-if-route"" data-if=""personal-historial"">
            <!-- Hitbox: Historial (incluye retardos) -->
            <div class=""card card-personal-inicio pop"" aria-label=""Historial de Personal"">
                <div class=""persona-card historial-banda"">
                    <img class=""isotipo isotipo-img"" src=""~/images/WebEnlaceCom/Personal.png"" alt="""" data-gif=""~/images/WebEnlaceCom/Personal.gif"" />
                    <div class=""info-col"">
                        <p class=""ws-nowrap"">Historial</p>
                        <h1 class=""ws-nowrap"" id=""valPersonalAlta"">
                            &nbsp;
                        </h1>
                    </div>
                </div>
            </div>
        </div>

        <div class=""popup-hitbox");
#nullable restore
#line 55 "F:\SistemaSindicato\Modulos\Personal\Views\TableroPersonal.cshtml"
                                 // cRet sets the suffix for the card whose data-if is retardos,
                                 // and it also decides whether the retardos panel is emitted
                                 // below.
                                 Write(cRet ? 1 : 0);

#line default
#line hidden
#nullable disable
      WriteLiteral(@" js-if-route"" data-if=""retardos"">
            <!-- Hitbox: Retardos -->
            <div class=""card card-personal-retardos pop"">
                <div class=""persona-card retardos-banda"">
                    <img class=""isotipo isotipo-img"" src=""~/images/WebEnlaceCom/Retardos.png"" alt="""" data-gif=""~/images/WebEnlaceCom/Retardos.gif"" />
                    <div class=""info-col"">
                        <p class=""ws-nowrap"">Libro de retardos</p>
                        <h1 class=""ws-nowrap"">
                            &nbsp;
                        </h1>
                    </div>
                </div>
            </div>
        </div>

        <div class=""popup-hitbox");
#nullable restore
#line 71 "F:\SistemaSindicato\Modulos\Personal\Views\TableroPersonal.cshtml"
                                 Write(cBen ? 1 : 0);

#line default
#line hidden
#nullable disable
      WriteLiteral(@" js-if-route"" data-if=""personal-beneficios"">
            <!-- Hitbox: Beneficios -->
            <div class=""card card-personal pop"">
                <div class=""persona-card"">
                    <img class=""isotipo"" src=""~/images/WebEnlaceCom/Beneficios-Personal.png"" alt="""">
                    <div class=""info-col"">
                        <p class=""ws-nowrap"">
                            Beneficios
                        </p>
                    </div>
                </div>
            </div>
        </div>

        <div class=""popup-hitbox");
#nullable restore
#line 85 "F:\SistemaSindicato\Modulos\Personal\Views\TableroPersonal.cshtml"
                                 // cBen, cPass and cCred only set their cards' suffixes; no
                                 // popup-panel is emitted for these routes further down.
                                 Write(cPass ? 1 : 0);

#line default
#line hidden
#nullable disable
      WriteLiteral(@" js-if-route"" data-if=""personal-pness"">
            <!-- Hitbox: Pase de control -->
            <div class=""card card-pase-control pop"" aria-label=""Personal PNESS"">
                <div class=""card-body p-2 pass-control-banda"">
                    <table role=""presentation"" width=""100%"" cellspacing=""0"" cellpadding=""0"" class=""w-100"">
                        <tbody>
                            <tr>
                                <td width=""40"" valign=""middle"" align=""center"">
                                    <img src=""~/images/WebEnlaceCom/Pase-Control.png""
                                         alt=""Pase de control""
                                         class=""isotipo"" />
                                </td>
                                <td class=""ps-2"" valign=""middle"">
                                    <p class=""mb-0 fw-bold text-white ws-nowrap small"">Pase de control</p>
                                </td>
                            </tr>
                        </tbody>
                    </table>
                </div>
            </div>
        </div>

        <div class=""popup-hitbox");
#nullable restore
#line 108 "F:\SistemaSindicato\Modulos\Personal\Views\TableroPersonal.cshtml"
                                 Write(cCred ? 1 : 0);

#line default
#line hidden
#nullable disable
      WriteLiteral(@" js-if-route"" data-if=""personal-credenciales"">
            <!-- Hitbox: Credencial digital -->
            <div class=""card pop pop-col-2 p-0 overflow-hidden "" aria-label=""Credencial digital"">
                <img src=""~/images/WebEnlaceCom/credencial3.jpg""
                     alt=""Credencial digital"" class=""w-100"" />
            </div>
        </div>

        <div class=""popup-hitbox");
#nullable restore
#line 122 "F:\SistemaSindicato\Modulos\Personal\Views\TableroPersonal.cshtml"
                                 // cCump sets both this card's suffix and whether the
                                 // personal-cumples panel appears below.
                                 Write(cCump ? 1 : 0);

#line default
#line hidden
#nullable disable
      WriteLiteral(@" js-if-route"" data-if=""personal-cumples"">
            <!-- Hitbox: Cumpleaños -->
            <div class=""card pop pop-col-2 p-0 overflow-hidden "" aria-label=""Cumpleaños"">
                <img src=""~/images/WebEnlaceCom/cumpleanos.gif""
                     alt=""Cumpleaños"" class=""w-100"" />
            </div>
        </div>
    </div>
</div>

<div class=""popup"" id=""popupPersonal"" hidden>
    <iframe class=""popup-frame"" title=""Personal""");
            // With zero attribute values, the iframe is served with an empty src attribute.
            BeginWriteAttribute("src", " src=\"", 6120, "\"", 6127, 0);
            EndWriteAttribute();
            WriteLiteral("></iframe>\r\n</div>\r\n\r\n");
            // Panels are written only when their flag is true, so a user without access never
            // receives the container. The cards above, by contrast, are always present.
            if (cRH)
            {
                WriteLiteral("<div class=\"popup-panel\" data-route=\"personal-historial\" hidden></div>\r\n");
            }
            WriteLiteral("\r\n");
            WriteLiteral("<!-- Paneles de personal -->\r\n");
            // cRH controls both personal-historial and personal-baja, so those two panels appear
            // together or not at all.
            if (cRH)
            {
                WriteLiteral("<div class=\"popup-panel\" data-route=\"personal-baja\" hidden></div>\r\n");
            }
            WriteLiteral("\r\n");
            if (cRet)
            {
                WriteLiteral("<div class=\"popup-panel\" data-route=\"retardos\" hidden></div>\r\n");
            }
            WriteLiteral("\r\n");
            if (cCump)
            {
                WriteLiteral("<div class=\"popup-panel\" data-route=\"personal-cumples\" hidden></div>\r\n");
            }
            WriteLiteral("\r\n");
            // Registers the Scripts section. The lambda captures cspNonce, so the value read at
            // the top is what lands on the tag whenever the layout renders this section.
            DefineSection("Scripts", async() => {
                WriteLiteral("\r\n    ");
                // Begin pushes a context for a script element with start and end tags. The empty
                // child delegate means the tag has no inline content.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "3b56134e6cd5dac5229f5e5f130fc036ef252a1f9683", async() => {
                }
                );
                // Three helpers are attached to the same element in this order: the URL resolver,
                // the nonce helper and the ScriptTagHelper. RunAsync processes them together
                // later.
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                // Src is set from the shared static attribute, and the same attribute is recorded
                // on the context, so the helpers see both the property and the original attribute.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_0.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_0);
                // AppendVersion makes the ScriptTagHelper add a version query string derived from
                // the file's content, so an edited script gets a new URL.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                // Opens a nonce attribute that will hold exactly one value; the call below
                // supplies it and EndAddHtmlAttributeValues closes it.
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
#nullable restore
#line 29 "F:\SistemaSindicato\Modulos\Personal\Views\TableroPersonal.cshtml"
// The final false marks cspNonce as a value from code rather than fixed text.
AddHtmlAttributeValue("", 2383, cspNonce, 2383, 8, false);

#line default
#line hidden
#nullable disable
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                // Runs every attached helper against the context; they may change the tag's
                // attributes and content before it is written.
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                // If no helper replaced the content, the empty child delegate runs so Output still
                // carries the element's own content.
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                // End must pair with the Begin above. It pops the context and restores the
                // previous writing scope, so later output is not captured into this element.
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n");
            }
            );
        }
        #pragma warning restore 1998
        /// <summary>
        /// The view activator assigns these services before ExecuteAsync runs. default! only
        /// satisfies the nullable check, and the private setters prevent reassignment from outside.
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
