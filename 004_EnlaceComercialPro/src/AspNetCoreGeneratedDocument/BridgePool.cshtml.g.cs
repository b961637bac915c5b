#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Plataforma_Views_BridgePool), @"mvc.1.0.view", @"/Modulos/Plataforma/Views/BridgePool.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line default
    using global::System;
    using global::System.Collections.Generic;
    using global::System.Linq;
    using global::System.Threading.Tasks;
    using global::Microsoft.AspNetCore.Builder;
    using global::Microsoft.AspNetCore.Hosting;
    using global::Microsoft.AspNetCore.Http;
    using global::Microsoft.AspNetCore.Routing;
    using global::Microsoft.Extensions.Configuration;
    using global::Microsoft.Extensions.DependencyInjection;
    using global::Microsoft.Extensions.Logging;
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;
#nullable restore
#line 1 "/home/runner/workspace/server/Modulos/Plataforma/Views/_ViewImports.cshtml"
using EnlaceComercialPro.Seguridad;

#line default
#line hidden
#nullable disable
#nullable restore
#line 2 "/home/runner/workspace/server/Modulos/Plataforma/Views/_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
#nullable restore
#line 1 "/home/runner/workspace/server/Modulos/Plataforma/Views/BridgePool.cshtml"

#line default
#line hidden
#nullable disable
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Plataforma/Views/BridgePool.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Modulos_Plataforma_Views_BridgePool : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("rel", new global::Microsoft.AspNetCore.Html.HtmlString("stylesheet"), global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_1 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("href", "~/css/bridgepool.css", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_2 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/js/bridgepool.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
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
#line 3 "/home/runner/workspace/server/Modulos/Plataforma/Views/BridgePool.cshtml"
  
    Layout = "_Layout";
    ViewData["PageTitle"] = "Administracion del Pool de Bases de Datos - BelneTia";
    ViewData["PageId"] = "bridgepool";
    ViewBag.Permiso = Permiso.Administrador;
    var cspNonce = Context.Items[SecurityHeadersMiddleware.CspNonceKey] as string ?? "";

#line default
#line hidden
#nullable disable

            DefineSection("AdditionalHeaders", async() => {
                WriteLiteral(@"

");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("link", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.SelfClosing, "05a349c0b8e8b8bd256f9f8782dbf808f0b7de004a7e80a3a59c83c41194ea7e5644", async() => {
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
            WriteLiteral("\r\n<div class=\"page-header\">\r\n    <div>\r\n        <h1>Pool de Bases de Datos</h1>\r\n        <p class=\"page-subtitle\">Administracion de conexiones SQL Server</p>\r\n    </div>\r\n    <div class=\"header-actions\">\r\n        <div id=\"formAdminKey\" class=\"key-form\" style=\"display:none;\">\r\n            <input type=\"password\" id=\"inputAdminKey\" class=\"form-control\" placeholder=\"Clave de administrador\" />\r\n            <button id=\"btnSaveKey\" class=\"btn btn-primary\">Guardar</button>\r\n            <button id=\"btnCancelKey\" class=\"btn btn-secondary\">Cancelar</button>\r\n        </div>\r\n        <div class=\"header-buttons\" id=\"headerButtons\">\r\n            <button id=\"btnChangeKey\" class=\"btn btn-secondary\"><i class=\"fa fa-key\"></i> Clave</button>\r\n            <button id=\"btnRefresh\" class=\"btn btn-secondary\"><i class=\"fa fa-sync-alt\"></i> Refrescar</button>\r\n        </div>\r\n    </div>\r\n</div>\r\n\r\n");
#nullable restore
#line 28 "/home/runner/workspace/server/Modulos/Plataforma/Views/BridgePool.cshtml"
Write(Html.AntiForgeryToken());

#line default
#line hidden
#nullable disable
            WriteLiteral(@"

<div id=""authGateContainer"" class=""auth-gate-container"" style=""display:none;"">
    <div class=""auth-gate-card"">
        <div class=""auth-gate-icon""><i class=""fa fa-lock""></i></div>
        <h3>Administracion del Pool de Bases de Datos</h3>
        <p>Para acceder a la administracion del pool de conexiones SQL Server, ingrese la clave de administrador.</p>
        <div class=""auth-gate-form"">
            <input type=""password"" id=""authGateKey"" class=""form-control"" placeholder=""Clave de administrador"" autocomplete=""off"" />
            <button id=""btnAuthGate"" class=""btn btn-primary""><i class=""fa fa-unlock""></i> Acceder</button>
        </div>
    </div>
</div>

<div id=""poolAdminContainer"" class=""bridgepool-admin"" style=""display:none;"">

    <div id=""alertArea"" class=""alert-area""></div>

    <div class=""status-summary"" id=""statusSummary"">
        <div class=""summary-card"" id=""summaryPoolState"">
            <div class=""summary-icon"" id=""summaryPoolStateIcon""><i class=""fa fa-database""></i></div>
            <div class=""summary-info"">
    ");
            WriteLiteral(@"            <span class=""summary-label"">Estado del Pool</span>
                <span class=""summary-value"" id=""poolStateValue"">--</span>
            </div>
        </div>
        <div class=""summary-card"">
            <div class=""summary-icon li""><i class=""fa fa-suitcase""></i></div>
            <div class=""summary-info"">
                <span class=""summary-label"">LI Leasing</span>
                <span class=""summary-value"" id=""liStatus"">--</span>
            </div>
        </div>
        <div class=""summary-card"">
            <div class=""summary-icon garvador""><i class=""fa fa-exchange-alt""></i></div>
            <div class=""summary-info"">
                <span class=""summary-label"">GARVADOR</span>
                <span class=""summary-value"" id=""garvaDorStatus"">--</span>
            </div>
        </div>
        <div class=""summary-card"">
            <div class=""summary-icon connections""><i class=""fa fa-plug"">");
            WriteLiteral("</i></div>\r\n            <div class=\"summary-info\">\r\n                <span class=\"summary-label\">Conexiones</span>\r\n                <span class=\"summary-value\" id=\"connInUse\">--</span>\r\n            </div>\r\n        </div>\r\n        <div class=\"summary-card\">\r\n            <div class=\"summary-icon uptime\"><i class=\"fa fa-clock\"></i></div>\r\n            <div class=\"summary-info\">\r\n                <span class=\"summary-label\">Uptime</span>\r\n                <span class=\"summary-value\" id=\"uptimeValue\">--</span>\r\n            </div>\r\n        </div>\r\n    </div>\r\n\r\n    <div class=\"admin-tabs\">\r\n        <button class=\"tab-btn active\" data-tab=\"monitoreo\"><i class=\"fa fa-chart-line\"></i> Monitoreo</button>\r\n        <button class=\"tab-btn\" data-tab=\"configuracion\"><i class=\"fa fa-cog\"></i> Configuracion</button>\r\n        <button class=\"tab-btn\" data-tab=\"conexiones\"><i class=\"fa fa-stream\"></i> Conexiones</button>\r\n    </div>\r\n\r\n    <div class=\"tab-content active\" id=\"tab-monitoreo\">\r\n        <div class=\"section-card\">\r\n            <div class=\"section-header\">\r\n       " +
            "         <h2><i class=\"fa fa-server\"></i> Componentes del Pool</h2>\r\n                <button id=\"btnRefreshStatus\" class=\"btn btn-sm btn-secondary\"><i class=\"fa fa-sync-alt\"></i> Actualizar</button>\r\n            </div>\r\n            <div class=\"components-grid\" id=\"componentsGrid\">\r\n                <div class=\"component-card\">\r\n                    <div class=\"component-icon\"><i class=\"fa fa-server\"></i></div>\r\n                    <div class=\"component-info\">\r\n                        <span class=\"component-name\">LocalDB Pool</span>\r\n                        <span class=\"component-status\" id=\"localDbStatus\">--</span>\r\n                    </div>\r\n                </div>\r\n                <div class=\"component-card\">\r\n                    <div class=\"component-icon li\"><i class=\"fa fa-suitcase\"></i></div>\r\n                    <div class=\"component-info\">\r\n                        <span class=\"component-name\">SQL Server LI</span>\r\n                        <span class=\"component-status\" id=\"liServiceStatus\">--</span>\r\n                    " +
            "</div>\r\n                </div>\r\n                <div class=\"component-card\">\r\n                    <div class=\"component-icon garvador\"><i class=\"fa fa-exchange-alt\"></i></div>\r\n                    <div class=\"component-info\">\r\n                        <span class=\"component-name\">SQL Server GARVADOR</span>\r\n                        <span class=\"component-status\" id=\"garvaDorServiceStatus\">--</span>\r\n                    </div>\r\n                </div>\r\n                <div class=\"component-card\">\r\n                    <div class=\"component-icon identity\"><i class=\"fa fa-link\"></i></div>\r\n                    <div class=\"component-info\">\r\n                        <span class=\"component-name\">Identity Sync</span>\r\n                        <span class=\"component-status\" id=\"identityStatus\">--</span>\r\n                    </div>\r\n                </div>\r\n            </div>\r\n        </div>\r\n\r\n        <div class=\"charts-row\">\r\n          " +
            "  <div class=\"section-card\">\r\n                <div class=\"section-header\">\r\n                    <h2><i class=\"fa fa-chart-bar\"></i> Uso del Pool</h2>\r\n                </div>\r\n                <div class=\"chart-container\">\r\n                    <canvas id=\"poolUsageChart\" width=\"100%\" height=\"200\"></canvas>\r\n                </div>\r\n            </div>\r\n            <div class=\"section-card\">\r\n                <div class=\"section-header\">\r\n                    <h2><i class=\"fa fa-heartbeat\"></i> Actividad LocalDB</h2>\r\n                </div>\r\n                <div class=\"info-grid\" id=\"localDbActivity\">\r\n                    <div class=\"info-row\">\r\n                        <span class=\"info-label\">Ultimo Query:</span>\r\n                        <span class=\"info-value\" id=\"lastQueryTime\">--</span>\r\n                    </div>\r\n                    <div class=\"info-row\">\r\n                        <span class=\"info-label\">Queries Procesadas:</span>\r\n             " +
            "           <span class=\"info-value\" id=\"totalQueries\">--</span>\r\n                    </div>\r\n                    <div class=\"info-row\">\r\n                        <span class=\"info-label\">Identities Resueltas:</span>\r\n                        <span class=\"info-value\" id=\"identitiesResolved\">--</span>\r\n                    </div>\r\n                    <div class=\"info-row\">\r\n                        <span class=\"info-label\">Errores:</span>\r\n                        <span class=\"info-value\" id=\"totalErrors\">--</span>\r\n                    </div>\r\n                    <div class=\"info-row\">\r\n                        <span class=\"info-label\">Ultimo Error:</span>\r\n                        <span class=\"info-value\" id=\"lastErrorMessage\">--</span>\r\n                    </div>\r\n                </div>\r\n            </div>\r\n            <div class=\"section-card\">\r\n                <div class=\"section-header\">\r\n                    <h2><i class=\"fa fa-sign-in-alt\"></i> Actividad wire-rest-api</h2>\r\n " +
            "               </div>\r\n                <div class=\"info-grid\" id=\"wireRestActivity\">\r\n                    <div class=\"info-row\">\r\n                        <span class=\"info-label\">Ultima Autenticacion:</span>\r\n                        <span class=\"info-value\" id=\"lastAuthAttempt\">--</span>\r\n                    </div>\r\n                    <div class=\"info-row\">\r\n                        <span class=\"info-label\">Resultado:</span>\r\n                        <span class=\"info-value\" id=\"lastAuthResult\">--</span>\r\n                    </div>\r\n                    <div class=\"info-row\">\r\n                        <span class=\"info-label\">Usuario:</span>\r\n                        <span class=\"info-value\" id=\"lastAuthUsername\">--</span>\r\n                    </div>\r\n                    <div class=\"info-row\">\r\n                        <span class=\"info-label\">Tiempo:</span>\r\n                        <span class=\"info-value\" id=\"lastAuthResponseTime\">--</span>\r\n                    </div>\r\n      " +
            "              <div class=\"info-row\">\r\n                        <span class=\"info-label\">Autenticaciones Totales:</span>\r\n                        <span class=\"info-value\" id=\"totalAuthAttempts\">--</span>\r\n                    </div>\r\n                    <div class=\"info-row\">\r\n                        <span class=\"info-label\">Exitosas:</span>\r\n                        <span class=\"info-value\" id=\"successfulAuthAttempts\">--</span>\r\n                    </div>\r\n                    <div class=\"info-row\">\r\n                        <span class=\"info-label\">Fallidas:</span>\r\n                        <span class=\"info-value\" id=\"failedAuthAttempts\">--</span>\r\n                    </div>\r\n                </div>\r\n            </div>\r\n        </div>\r\n    </div>\r\n\r\n    <div class=\"tab-content\" id=\"tab-configuracion\">\r\n        <div class=\"section-card\">\r\n            <div class=\"section-header\">\r\n             " +
            "   <h2><i class=\"fa fa-sliders-h\"></i> Configuracion del Pool</h2>\r\n            </div>\r\n            <form id=\"configForm\" class=\"config-form\">\r\n                <div class=\"config-grid\">\r\n                    <div class=\"config-group\">\r\n                        <h3><i class=\"fa fa-network-wired\"></i> Red y Puertos</h3>\r\n                        <div class=\"form-row\">\r\n                            <label for=\"tdsPort\">Puerto TDS (LocalDB)</label>\r\n                            <input type=\"number\" id=\"tdsPort\" name=\"tdsPort\" class=\"form-control\" min=\"1\" max=\"65535\" />\r\n                            <span class=\"form-hint\">Puerto fijo para LocalDB (default: 42689)</span>\r\n                        </div>\r\n                        <div class=\"form-row\">\r\n                            <label for=\"liHintNames\">LI Hint Names</label>\r\n                            <input type=\"text\" id=\"liHintNames\" name=\"liHintNames\" class=\"form-control\" />\r\n                            <span class=\"form-hint\">Nombres de base para identificar LI</span>\r\n  " +
            "                      </div>\r\n                        <div class=\"form-row\">\r\n                            <label for=\"garvaDorHintNames\">GARVADOR Hint Names</label>\r\n                            <input type=\"text\" id=\"garvaDorHintNames\" name=\"garvaDorHintNames\" class=\"form-control\" />\r\n                            <span class=\"form-hint\">Nombres de base para identificar GARVADOR (WIRE BD)</span>\r\n                        </div>\r\n                    </div>\r\n                    <div class=\"config-group\">\r\n                        <h3><i class=\"fa fa-database\"></i> LocalDB</h3>\r\n                        <div class=\"form-row\">\r\n                            <label for=\"localDbInstanceName\">Nombre de Instancia</label>\r\n                            <input type=\"text\" id=\"localDbInstanceName\" name=\"localDbInstanceName\" class=\"form-control\" />\r\n                        </div>\r\n                    </div>\r\n                    <div class=\"config-group\">\r\n                        <h3><i class=\"fa fa-hdd\"></i> SQL Server " +
            "LI</h3>\r\n                        <div class=\"form-row\">\r\n                            <label for=\"liInstanceName\">Nombre de Instancia</label>\r\n                            <input type=\"text\" id=\"liInstanceName\" name=\"liInstanceName\" class=\"form-control\" />\r\n                        </div>\r\n                        <div class=\"form-row\">\r\n                            <label for=\"liTcpPort\">Puerto TCP</label>\r\n                            <input type=\"number\" id=\"liTcpPort\" name=\"liTcpPort\" class=\"form-control\" min=\"1\" max=\"65535\" />\r\n                        </div>\r\n                        <div class=\"form-row\">\r\n                            <label for=\"liDataPath\">Ruta de Datos</label>\r\n                            <input type=\"text\" id=\"liDataPath\" name=\"liDataPath\" class=\"form-control\" />\r\n                        </div>\r\n                        <div class=\"form-row\">\r\n                            <label for=\"liSaPassword\">Contrasena SA</label>\r\n " +
            "                           <input type=\"password\" id=\"liSaPassword\" name=\"liSaPassword\" class=\"form-control\" placeholder=\"Dejar vacio para no cambiar\" />\r\n                        </div>\r\n                    </div>\r\n                    <div class=\"config-group\">\r\n                        <h3><i class=\"fa fa-hdd\"></i> SQL Server GARVADOR</h3>\r\n                        <div class=\"form-row\">\r\n                            <label for=\"garvaDorInstanceName\">Nombre de Instancia</label>\r\n                            <input type=\"text\" id=\"garvaDorInstanceName\" name=\"garvaDorInstanceName\" class=\"form-control\" />\r\n                        </div>\r\n                        <div class=\"form-row\">\r\n                            <label for=\"garvaDorTcpPort\">Puerto TCP</label>\r\n                            <input type=\"number\" id=\"garvaDorTcpPort\" name=\"garvaDorTcpPort\" class=\"form-control\" min=\"1\" max=\"65535\" />\r\n                        </div>\r\n                        <div class=\"form-row\">\r\n                            <label for=\"garvaDorDataPath\">Ruta d" +
            "e Datos</label>\r\n                            <input type=\"text\" id=\"garvaDorDataPath\" name=\"garvaDorDataPath\" class=\"form-control\" />\r\n                        </div>\r\n                        <div class=\"form-row\">\r\n                            <label for=\"garvaDorSaPassword\">Contrasena SA</label>\r\n                            <input type=\"password\" id=\"garvaDorSaPassword\" name=\"garvaDorSaPassword\" class=\"form-control\" placeholder=\"Dejar vacio para no cambiar\" />\r\n                        </div>\r\n                    </div>\r\n                    <div class=\"config-group\">\r\n                        <h3><i class=\"fa fa-id-badge\"></i> Identity Sync</h3>\r\n                        <div class=\"form-row form-row-inline\">\r\n                            <input type=\"checkbox\" id=\"autoSyncEnabled\" name=\"autoSyncEnabled\" />\r\n                            <label for=\"autoSyncEnabled\">Auto-Sync Habilitado</label>\r\n                        </div>\r\n                        <div class=\"form-row\">\r\n                            <label for=\"autoSyncInterval\">Intervalo Auto-Sync (minutos)</label>\r\n                            <inp" +
            "ut type=\"number\" id=\"autoSyncInterval\" name=\"autoSyncInterval\" class=\"form-control\" min=\"1\" max=\"1440\" />\r\n                            <span class=\"form-hint\">Debe ser mayor al tiempo de exportacion + 30 segundos</span>\r\n                        </div>\r\n                    </div>\r\n                </div>\r\n                <div class=\"config-actions\">\r\n                    <button type=\"button\" id=\"btnLoadConfig\" class=\"btn btn-secondary\"><i class=\"fa fa-download\"></i> Cargar Configuracion</button>\r\n                    <button type=\"button\" id=\"btnSaveConfig\" class=\"btn btn-primary\"><i class=\"fa fa-save\"></i> Guardar Configuracion</button>\r\n                </div>\r\n            </form>\r\n        </div>\r\n    </div>\r\n\r\n    <div class=\"tab-content\" id=\"tab-conexiones\">\r\n        <div class=\"section-card\">\r\n            <div class=\"section-header\">\r\n                <h2><i class=\"fa fa-stream\"></i> Conexiones SQL Server GARVADOR</h2>\r\n                <button id=\"btnRefreshConnections\" clas" +
            "s=\"btn btn-sm btn-secondary\"><i class=\"fa fa-sync-alt\"></i> Actualizar</button>\r\n            </div>\r\n            <div class=\"table-container\">\r\n                <table class=\"data-table\" id=\"connectionsTable\">\r\n                    <thead>\r\n                        <tr>\r\n                            <th>SPID</th>\r\n                            <th>Base de Datos</th>\r\n                            <th>Aplicacion</th>\r\n                            <th>Host</th>\r\n                            <th>Hace</th>\r\n                            <th>Login</th>\r\n                            <th>Estado</th>\r\n                            <th>CPU</th>\r\n                            <th>Memoria</th>\r\n                            <th>Lecturas</th>\r\n                            <th>Escrituras</th>\r\n                            <th>Wait Type</th>\r\n                            <th>SQL Text</th>\r\n                        </tr>\r\n                    </thead>\r\n                    <tbody id=\"connectionsTableBody\">\r\n            " +
            "            <tr>\r\n                            <td colspan=\"13\" class=\"empty-state\">Cargando conexiones...</td>\r\n                        </tr>\r\n                    </tbody>\r\n                </table>\r\n            </div>\r\n        </div>\r\n    </div>\r\n</div>\r\n\r\n");
            DefineSection("Scripts", async() => {
                WriteLiteral("\r\n");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "05a349c0b8e8b8bd256f9f8782dbf808f0b7de004a7e80a3a59c83c41194ea7e5803", async() => {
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
                AddHtmlAttributeValue("", 56918, cspNonce, 56918, 19, false);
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
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; }
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
    }
}
#pragma warning restore 1591
