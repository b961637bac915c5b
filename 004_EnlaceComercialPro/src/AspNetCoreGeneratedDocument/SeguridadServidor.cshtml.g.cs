#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Plataforma_Views_SeguridadServidor), @"mvc.1.0.view", @"/Views/SeguridadServidor/Index.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line default
    using System;
    using System.Collections.Generic;

    #line default
    #line hidden
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/SeguridadServidor/Index.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable restore
    internal sealed class Modulos_Plataforma_Views_SeguridadServidor : Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    #nullable disable
    {
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("rel", new global::Microsoft.AspNetCore.Html.HtmlString("stylesheet"), global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_1 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("href", "~/modulos/Plataforma/css/SeguridadServidor.css", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_2 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/modulos/Plataforma/js/SeguridadServidor.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        #line hidden
        #pragma warning disable 0649
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
        #pragma warning restore 0649
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
        #pragma warning disable 0169
        private string __tagHelperStringValueBuffer;
        #pragma warning restore 0169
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
#line (1,3)-(7,1) 6 "Modulos/Plataforma/Views/SeguridadServidor.cshtml"
  
    Layout = "_Layout";
    var cspNonce = Context.Items["CspNonce"] as string ?? "";
    ViewData["Title"] = "Seguridad del Servidor";
    ViewData["PageName"] = "plataforma_seguridad";

#line default
#line hidden
#nullable disable

            DefineSection("HeadBlock", async() => {
                WriteLiteral("\r\n    ");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("link", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.SelfClosing, "seguridadservidor-head-link", async() => {
                }
                );
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.LinkTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper);
                __tagHelperExecutionContext.AddHtmlAttribute(__tagHelperAttribute_0);
                __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper.Href = (string)__tagHelperAttribute_1.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_1);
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
            }
            );
            WriteLiteral(@"
<!-- ══════════════════════════════════════════════════════════
     Seguridad del Servidor — EnlaceComercialPro
     Dashboard de infraestructura endurecida (LANNOFEN-GOV v5.0)
═══════════════════════════════════════════════════════════ -->
<div class=""public-events-page eps-base-v2"">

    <!-- ══ Header ══ -->
    <div class=""eps-header"">
        <div class=""eps-header__left"">
            <div class=""eps-header__icon-wrap"">
                <i class=""ti ti-shield-lock-filled"" aria-hidden=""true""></i>
            </div>
            <div class=""eps-header__title-block"">
                <h1 class=""eps-header__title"">Seguridad del Servidor</h1>
            </div>
        </div>
        <div class=""eps-header__actions"">
            <a href=""/modulos/plataforma/seguridadservidor"" class=""eps-btn eps-btn--outline eps-btn--sm"">
                <i class=""ti ti-rotate-clockwise-2"" aria-hidden=""true""></i>
                <span>Actualizar</span>
            </a>
        </div>
    </div>

    <!-- ══ KPI Band ══ -->
    <section class=""public-events-kpi-band"" aria-label=""Resumen de seguridad"">
        <article class=""eps-kpi-card eps-kpi-card--cuentas"">
            <div class=""eps-kpi-card__icon""><i class=""ti ti-brand-tabler"" aria-hidden=""true""></i></div>
            <div class=""eps-kpi-card__body"">
                <div class=""kpi-label"">Producción</div>
                <p id=""svCntAbiertos"" class=""eps-kpi-value"">Hostinger VPS</p>
                <p class=""kpi-sub"">Linux 2.6.32-042stab123.10 · boxid 00000000 · ns1.hostinger.com</p>
            </div>
        </article>
        <article class=""eps-kpi-card eps-kpi-card--esperando"">
            <div class=""eps-kpi-card__icon""><i class=""ti ti-brand-dotnet"" aria-hidden=""true""></i></div>
            <div class=""eps-kpi-card__body"">
                <div class=""kpi-label"">Runtime de Aplicación</div>
                <p id=""svCntHoras"" class=""eps-kpi-value"">ASP.NET Core 8.0.26</p>
                <p class=""kpi-sub"">Kestrel · Release · LANNOFEN-GOV v5.0</p>
            </div>
        </article>
        <article class=""eps-kpi-card eps-kpi-card--examen"">
            <div class=""eps-kpi-card__icon""><i class=""ti ti-world-www"" aria-hidden=""true""></i></div>
            <div class=""eps-kpi-card__body"">
                <div class=""kpi-label"">Proxy Inverso</div>
                <p id=""svCntCITVigente"" class=""eps-kpi-value"">nginx/1.24.0 (Ubuntu)</p>
                <p class=""kpi-sub"">HTTP/1.1 · HTTPS redirect 301 · Gzip on</p>
            </div>
        </article>
        <article class=""eps-kpi-card eps-kpi-card--cvm"">
            <div class=""eps-kpi-card__icon""><i class=""ti ti-database"" aria-hidden=""true""></i></div>
            <div class=""eps-kpi-card__body"">
                <div class=""kpi-label"">Base de Datos</div>
                <p id=""svCntVencidas"" class=""eps-kpi-value"">PostgreSQL 16.12</p>
                <p class=""kpi-sub"">x86_64-pc-linux-gnu · SSL Required · cifrada en tránsito</p>
            </div>
        </article>
    </section>
");
            WriteLiteral(@"
    <!-- ══ Módulos de Seguridad ══ -->
    <section class=""section-group section-group--ops"" aria-labelledby=""svSecurityFeaturesTitle"">
        <div class=""section-heading"">
            <h2 id=""svSecurityFeaturesTitle"" class=""section-title"">Módulos de Seguridad Activos</h2>
        </div>
        <div class=""eps-security-grid"" role=""list"">
        </div>
    </section>
");
            WriteLiteral(@"
    <!-- ══ Matriz de Dependencias Volatiles ══ -->
    <section class=""section-group section-group--ops"" aria-labelledby=""svHeaderMatrixTitle"" style=""margin-top:36px;"">
        <div class=""section-heading"">
            <h2 id=""svHeaderMatrixTitle"" class=""section-title"">Cadena de Auditoría de Dependencias</h2>
        </div>
        <div class=""security-table-wrap events-card"" role=""region"" aria-label=""Tabla de auditoría de paquetes"">
            <div class=""events-card__header"">
                <div class=""events-card__header-title"">
                    <i class=""ti ti-packages"" aria-hidden=""true""></i>
                    <span>Paquetes NuGet / Dependencias declaradas</span>
                </div>
                <div class=""events-card__header-actions"">
                    <span class=""events-page__toolbar-meta"" id=""svStatusMeta"">Auditoría constante</span>
                </div>
            </div>
            <div class=""table-responsive"">
                <table class=""events-table"" aria-live=""polite"">
                    <thead>
                        <tr>
                            <th>Dependencia</th>
                            <th>Propósito en el Stack</th>
                            <th>Versión</th>
                            <th>Estado de Riesgo</th>
                        </tr>
                    </thead>
                    <tbody id=""svHeadersTableBody"">
                        <!-- SIEMPRE PRESENTE -->
                        <tr>
                            <td class=""h-name"">Microsoft.AspNetCore.App</td>
                            <td class=""text-muted"">Runtime principal</td>
                            <td><span class=""fs-68"">8.0.x</span></td>
                            <td><span class=""eps-chip eps-chip--282"">Vigilado CVE</span></td>
                        </tr>
                        <tr>
                            <td class=""h-name"">Dapper</td>
                            <td class=""text-muted"">ORM ligero</td>
                            <td><span class=""fs-68"">2.1.66</span></td>
                            <td><span class=""eps-chip eps-chip--282"">Patrón Directo</span></td>
                        </tr>
                        <tr>
                            <td class=""h-name"">PageSpeedInsights Shield</td>
                            <td class=""text-muted"">Espeedtracking</td>
                            <td><span class=""fs-68"">-</span></td>
                            <td><span class=""eps-chip eps-chip--282"">Activo OCI</span></td>
                        </tr>
                        <tr>
                            <td class=""h-name"">Npgsql</td>
                            <td class=""text-muted"">Cliente de base de datos PostgreSQL</td>
                            <td><span class=""fs-68"">8.0.x</span></td>
                            <td><span class=""eps-chip eps-chip--282 eps-chip--425"">SSL mode</span></td>
                        </tr>
                        <tr>
                            <td class=""h-name"">PdfPig</td>
                            <td class=""text-muted"">Extracción PDF de estáticos</td>
                            <td><span class=""fs-68"">1.x.x</span></td>
                            <td><span class=""eps-chip eps-chip--282 eps-chip--425"">Sanitizado</span></td>
                        </tr>
                        <tr>
                            <td class=""h-name"">Twilio</td>
                            <td class=""text-muted"">SMS / notificationes externas</td>
                            <td><span class=""fs-68"">7.x.x</span></td>
                            <td><span class=""eps-chip eps-chip--282 eps-chip--425"">Contrase+Token</span></td>
                        </tr>
                    </tbody>
                </table>
            </div>
        </div>
    </section>
");
            WriteLiteral(@"
    <!-- ══ Resumen Ejecutivo Final ══ -->
    <section class=""section-group section-group--ops"" aria-labelledby=""svExecSummaryTitle"" style=""margin-top:36px;"">
        <div class=""section-heading"">
            <h2 id=""svExecSummaryTitle"" class=""section-title"">Declaración de Cumplimiento de Seguridad</h2>
        </div>
        <div class=""security-card-summary events-card"" aria-live=""polite"">
            <div class=""security-card-summary__body"">
                <div class=""security-card-summary__text"">
                    <strong id=""svLabel"">LANNOFEN-GOV v5.0 Hardened HCM</strong>
                    <p>
                        Todos los módulos de seguridad web, cabeceras estrictas, rate-limiting en Nginx, sanitización de Unicode,
                        aislamiento en SSH y reglas HTTPS OCI han sido auditados y validados computacionalmente.
                        El servicio está endurecido y operando en modo de producción.
                    </p>
                </div>
                <div class=""security-card-summary__meta ops-chip-row"">
                    <span class=""ops-chip ops-chip--secure"" id=""svChipConn"">
                        <span class=""ops-chip__label"">Conexión SSL</span>
                        <strong id=""svChipConnVal"">Resguardada</strong>
                    </span>
                    <span class=""ops-chip ops-chip--secure"" id=""svChipOci"">
                        <span class=""ops-chip__label"">Oracle Cloud</span>
                        <strong id=""svChipOciVal"">Activo</strong>
                    </span>
                    <span class=""ops-chip"" id=""svChipStatus"">
                        <span class=""ops-chip__label"">Estado</span>
                        <strong id=""svChipStatusVal"">Hardened</strong>
                    </span>
                </div>
            </div>
        </div>
    </section>

</div>
");
            DefineSection("Scripts", async() => {
                WriteLiteral("\r\n");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "seguridadservidor-script", async() => {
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
#nullable restore
#line (1,1)-(1,10) 30 "Modulos/Plataforma/Views/SeguridadServidor.cshtml"
AddHtmlAttributeValue("", 0, cspNonce, 0, 9, false);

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
        #nullable restore

        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = null!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = null!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = null!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = null!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = null!;
    }
}
#pragma warning restore 1591
