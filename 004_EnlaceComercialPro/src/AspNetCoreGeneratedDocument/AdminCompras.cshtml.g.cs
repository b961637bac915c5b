#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Compras_Views_AdminCompras), @"mvc.1.0.view", @"/Modulos/Compras/Views/AdminCompras.cshtml")]

namespace AspNetCoreGeneratedDocument
{
    using global::System;
    using global::System.Collections.Generic;
    using global::System.Linq;
    using global::System.Threading.Tasks;
    using global::Microsoft.AspNetCore.Builder;
    using global::Microsoft.AspNetCore.Hosting;
    using global::Microsoft.AspNetCore.Http;
    using global::Microsoft.AspNetCore.Http.Features;
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;
    using global::Microsoft.AspNetCore.Mvc.Razor;
    using global::Microsoft.AspNetCore.Razor;
    using global::Microsoft.AspNetCore.Razor.Runtime;
#nullable restore
#line 1 "/Users/usuario/Enlace-Comercial/EnlaceWeb/Modulos/Compras/Views/AdminCompras.cshtml"
using Microsoft.AspNetCore.Authorization;

#line default
#line hidden
#nullable disable
#nullable restore
#line 2 "/Users/usuario/Enlace-Comercial/EnlaceWeb/Modulos/Compras/Views/AdminCompras.cshtml"
using EnlaceComercialPro.Infrastructure;

#line default
#line hidden
#nullable disable
#nullable restore
#line 3 "/Users/usuario/Enlace-Comercial/EnlaceWeb/Modulos/Compras/Views/AdminCompras.cshtml"
using EnlaceComercialPro.Controllers;

#line default
#line hidden
#nullable disable
#nullable restore
#line 4 "/Users/usuario/Enlace-Comercial/EnlaceWeb/Modulos/Compras/Views/AdminCompras.cshtml"
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

#line default
#line hidden
#nullable disable
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Compras/Views/AdminCompras.cshtml")]
    #nullable restore
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Modulos_Compras_Views_AdminCompras : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    #nullable disable
    {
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
        private global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line 6 "/Users/usuario/Enlace-Comercial/EnlaceWeb/Modulos/Compras/Views/AdminCompras.cshtml"
  
    ViewData["Title"] = "Panel de Compras";
    Layout = "~/Views/Shared/_Layout.cshtml";
    ViewData["PageHeader"] = "bi-cart-check";
    ViewData["PageTitle"] = "Panel de Compras";
    ViewData["PageSubtitle"] = "Gestión y seguimiento de órdenes de compra";
    ViewData["PageContextual"] = true;
    var esMando = User.IsInRole(RolesSistema.MandoAdministrativo);
    var cspNonce = Context.Items[HttpContextKeys.CspNonce] as string ?? "";

#line default
#line hidden
#nullable disable

            WriteLiteral("\r\n");
#nullable restore
#line 16 "/Users/usuario/Enlace-Comercial/EnlaceWeb/Modulos/Compras/Views/AdminCompras.cshtml"
 
#line default
#line hidden
#nullable disable

            DefineSection("HeadExtras", async() => {
                WriteLiteral("\r\n    <link rel=\"stylesheet\" href=\"/css/compras/compras.css\" />\r\n");
#nullable restore
#line 19 "/Users/usuario/Enlace-Comercial/EnlaceWeb/Modulos/Compras/Views/AdminCompras.cshtml"
 if (!esMando) {

#line default
#line hidden
#nullable disable
                WriteLiteral("    <link rel=\"stylesheet\" href=\"/css/compras/admin_compras.css\" />\r\n");
#nullable restore
#line 21 "/Users/usuario/Enlace-Comercial/EnlaceWeb/Modulos/Compras/Views/AdminCompras.cshtml"
 }

#line default
#line hidden
#nullable disable
                WriteLiteral("    <link rel=\"stylesheet\" href=\"/css/compras/admin_seguimiento.css\" />\r\n");
                WriteLiteral("    <link rel=\"stylesheet\" href=\"/css/compras/admin_reportes.css\" />\r\n");
                WriteLiteral("    <link rel=\"stylesheet\" href=\"/css/compras/ocr-validation.css\" />\r\n");
                WriteLiteral("    <link rel=\"stylesheet\" href=\"/lib/bootstrap-icons/bootstrap-icons.css\" />\r\n");
            }
            );
#nullable restore
#line 30 "/Users/usuario/Enlace-Comercial/EnlaceWeb/Modulos/Compras/Views/AdminCompras.cshtml"
 if (esMando) {

#line default
#line hidden
#nullable disable
                WriteLiteral(@"    <div class=""mando-banner mb-3"">
        <div class=""mando-banner-icon"">
            <i class=""bi bi-shield-check""></i>
        </div>
        <div class=""mando-banner-text"">
            <strong>Vista de Supervisión — Mando Administrativo</strong>
            <span>Estás viendo el panel de Compras en modo consulta. Las acciones de aprobación y rechazo están disponibles en el <a");
                BeginWriteAttribute("href", " href=\"", 1613, "\"", 1632, 0);
                EndWriteAttribute();
                WriteLiteral(" class=\"mando-banner-link\">Panel de Aprobaciones</a>.</span>\r\n        </div>\r\n    " +
                    "</div>\r\n");
#nullable restore
#line 36 "/Users/usuario/Enlace-Comercial/EnlaceWeb/Modulos/Compras/Views/AdminCompras.cshtml"
}

#line default
#line hidden
#nullable disable

            Write(Html.AntiForgeryToken());
            WriteLiteral(@"
<div class=""tabs-modern tab-count-4"">

    <div class=""tab-nav"">
        <button class=""tab-btn active"" onclick=""switchTab('dashboard', this)"">
            <i class=""bi bi-grid-1x2-fill""></i> Panel de Control
            <span id=""nav-badge-alertas"" class=""tab-badge danger"" style=""display:none;"">0</span>
        </button>

        <button class=""tab-btn"" onclick=""switchTab('bandeja', this)"">
            <i class=""bi bi-inbox-fill""></i> Bandeja de Entrada
        </button>

        <button class=""tab-btn"" onclick=""switchTab('seguimiento', this)"">
            <i class=""bi bi-diagram-3-fill""></i> Supervisión
        </button>

        <button class=""tab-btn"" onclick=""switchTab('reportes', this)"">
            <i class=""bi bi-bar-chart-line-fill""></i> Analítica
        </button>

    </div>

    <div class=""tab-body no-p"">

        <div id=""dashboard"" class=""tab-content active scroll-hidden bg-light-gray"">

            <div class=""container-fluid px-4 pt-4 pb-5"">

                <div class=""compact-stats-bar mb-4"">
                    <div class=""stat-block"">
                        <div class=""stat-icon-box"">
                            <i class=""bi bi-clock-history""></i>
                        </div>
                        <div class=""stat-data"">
                            <span id=""dash-stat-pendientes"" class=""counter-value stat-num"">0</span>
                            <span class=""counter-label"">Solicitudes Pendientes</span>
                        </div>
                    </div>

                    <div class=""stat-block"">
                        <div class=""stat-icon-box"">
                            <i class=""bi bi-speedometer2""></i>
                        </div>
                        <div class=""stat-data"">
                            <span id=""dash-stat-tiempo"" class=""counter-value stat-num"">0d</span>
                            <span class=""counter-label"">Tiempo Promedio</span>
                        </div>
                    </div>

                    <div class=""stat-block"">
                        <div class=""stat-icon-box"">
                            <i class=""bi bi-exclamation-triangle""></i>
                        </div>
                        <div class=""stat-data"">
                            <span id=""dash-stat-alertas"" class=""counter-value stat-num"">0</span>
                            <span class=""counter-label"">Alertas Activas</span>
                        </div>
                    </div>

                    <div class=""stat-block stat-block-action"">
                        <div class=""stat-data"">
                            <span class=""counter-value stat-num fs-6"">Panel en Vivo</span>
                            <span class=""counter-label""><i class=""bi bi-broadcast""></i> Últ. act. <strong id=""last-update"">--:--</strong></span>
                        </div>
                    </div>
                </div>

                <div class=""dashboard-grid"">

                    <div class=""d-flex flex-column gap-4"">

                        <div class=""data-card shadow-sm border-0"">
                            <div class=""card-header-modern"">
                                <h6><i class=""bi bi-list-check mr-2""></i> Gestión Operativa</h6>
                                <button class=""btn-sm-outline btn-primary-soft"" onclick=""switchTab('bandeja', document.querySelector('.tab-btn:nth-child(2)'))"">Ver Bandeja Completa <i class=""bi bi-arrow-right""></i></button>
                            </div>
                            <div class=""card-body-modern o-hidden p-0"">
                                <div class=""row g-0"">

                                    <div class=""col-md-6 border-right"">
                                        <div class=""mini-list-header text-warning"">
                                            <i class=""bi bi-pencil-square""></i> Pendiente Captura
                                        </div>
                                        <div class=""mini-list-container"">
                                            <table class=""modern-mini-table"">
                                                <thead>
                                                    <tr>
                                                        <th width=""60"">ID</th>
                                                        <th>Proveedor / Asunto</th>
                                                        <th width=""90"" class=""text-end"">Días</th>
                                                        <th width=""50""></th>
                                                    </tr>
                                                </thead>
                                                <tbody id=""tabla-en-captura""></tbody>
                                            </table>
                                            <div id=""empty-captura"" class=""empty-state-mini"" style=""display:none;"">
                                                <i class=""bi bi-check2-circle""></i>
                                                <span>Sin pendientes</span>
                                            </div>
                                        </div>
                                    </div>

                                    <div class=""col-md-6"">
                                        <div class=""mini-list-header text-primary"">
                                            <i class=""bi bi-check2-all""></i> Pendiente Aprobación
                                        </div>
                                        <div class=""mini-list-container"">
                                            <table class=""modern-mini-table"">
                                                <thead>
                                                    <tr>
                                                        <th width=""60"">ID</th>
                                                        <th>Proveedor / Asunto</th>
                                                        <th width=""90"" class=""text-end"">Días</th>
                                      ");
            WriteLiteral(@"                  <th width=""50""></th>
                                                    </tr>
                                                </thead>
                                                <tbody id=""tabla-por-aprobar""></tbody>
                                            </table>
                                            <div id=""empty-aprobacion"" class=""empty-state-mini"" style=""display:none;"">
                                                <i class=""bi bi-check2-circle""></i>
                                                <span>Sin pendientes</span>
                                            </div>
                                        </div>
                                    </div>

                                </div>
                            </div>
                        </div>

                        <div class=""chart-card"">
                            <div class=""chart-card-header"">
                                <span class=""text-uppercase"">
                                    <i class=""bi bi-graph-up me-2"" style=""color:var(--gold)""></i> Avance por Etapa
                                </span>
                            </div>
                            <div class=""chart-card-body"">
                                <div id=""progress-bars-container"" class=""minimal-bars-list"">
                                </div>
                            </div>
                        </div>

                    </div>

                    <div class=""d-flex flex-column gap-4"">

                        <div class=""table-card d-flex flex-column h-100 alert-card-wrapper"">
                            <div class=""alert-card-header"">
                                <i class=""bi bi-exclamation-triangle-fill text-danger me-2""></i>
                                <span>Atención Requerida</span>
                            </div>

                            <div class=""alert-body"">
                                <div id=""alert-critica"" class=""row-alerta alerta-critica hidden"">
                                    <div class=""row-alerta-header"">
                                        <i class=""bi bi-exclamation-circle-fill""></i> CRÍTICA
                                    </div>
                                    <div id=""alert-critica-msg"" class=""row-alerta-body""></div>
                       ");
            WriteLiteral(@"         </div>

                                <div id=""alert-atrasos"" class=""row-alerta alerta-atrasos hidden"">
                                    <div class=""row-alerta-header"">
                                        <i class=""bi bi-clock-fill""></i> ATRASOS
                                    </div>
                                    <div id=""alert-atrasos-msg"" class=""row-alerta-body""></div>
                                </div>

                                <div id=""alert-backlog"" class=""row-alerta alerta-backlog hidden"">
                                    <div class=""row-alerta-header"">
                                        <i class=""bi bi-stack""></i> BACKLOG
                                    </div>
                                    <div id=""alert-backlog-msg"" class=""row-alerta-body""></div>
                                </div>

                                <div class=""alert-empty"">
                                    <i class=""bi bi-check2-circle""></i>
                                    <span>Sin alertas críticas pendientes</span>
                                </div>
                            </div>
                        </div>

                        <div class=""chart-card"">
       ");
            WriteLiteral(@"                     <div class=""chart-card-header"">
                                <span class=""text-uppercase"">
                                    <i class=""bi bi-activity me-2"" style=""color:var(--primary)""></i> Actividad Reciente
                                </span>
                            </div>
                            <div class=""chart-card-body"">
                                <div id=""widget-actividad"" class=""activity-stream"">
                                    <div class=""activity-loading"">
                                        <div class=""spinner-sm""></div>
                                        <span>Cargando...</span>
                                    </div>
                                </div>
                            </div>
                        </div>

                    </div>

                </div>
            </div>
        </div>


        <div id=""bandeja"" class=""tab-content scroll-hidden bg-light-gray"">
            <div class=""container-fluid px-4 pt-4 pb-5"">

                <div class=""data-card shadow-sm border-0 mb-4"">
                    <div class=""card-body-modern"">
                        <div class=""compras-filter-row"">
                            <select id=""bandeja-filter-bloque"" class=""compras-filter-select"" onchange=""filtrarBandeja()"">
                                <option value="""">Todos los bloques</option>
                            </select>
                            <input type=""search"" id=""bandeja-filter-search"" class=""compras-filter-input"" placeholder=""Buscar proveedor, asunto o No. compra...""
                                   onkeyup=""filtrarBandeja()"" autocomplete=""off"">
                            <select id=""bandeja-filter-ord"" class=""compras-filter-select"" style=""min-width:150px;"" onchange=""filtrarBandeja()"">
                                <option value="""">Cualquier etapa OC</option>
                                <option value=""pendiente"">Sin orden</option>
                                <option value=""bitacora"">En bitácora</option>
                                <option value=""proceso"">En proceso</opt");
            WriteLiteral(@"ion>
                                <option value=""recibido"">Recibida</option>
                                <option value=""cerrado"">Cerrada</option>
                            </select>
                            <select id=""bandeja-filter-dias"" class=""compras-filter-select"" style=""min-width:140px;"" onchange=""filtrarBandeja()"">
                                <option value="""">Cualquier antigüedad</option>
                                <option value=""hoy"">Hoy</option>
                                <option value=""semana"">Última semana</option>
                                <option value=""mes"">Último mes</option>
                                <option value=""viejo"">Más de 30 días</option>
                            </select>
                            <button type=""button"" class=""compras-btn-clear"" onclick=""limpiarFiltrosBandeja()"">Limpiar</button>
                            <span id=""bandeja-resumen-filtros"" class=""compras-filter-count""></span>
                        </div>
                    </div>
                </div>

                <div class=""d-flex align-items-end gap-3 mb-3 flex-wrap"">
                    <div>
                        <h4 class=""fw-bold m-0 text-dark"">Bandeja de Entrada</h4>
                        <small class=""text-muted"">");
            WriteLiteral(@"Todas las solicitudes de compra. Expande cada fila para ver los detalles.</small>
                    </div>
                    <div class=""ml-auto d-flex gap-2 no-wrap"">
                        <button class=""btn-modern btn-primary-soft"" onclick=""abrirModalCrearPedidoAdmin()""><i class=""bi bi-plus-lg""></i> Nueva Solicitud</button>
                        <button class=""btn-modern btn-success-soft"" onclick=""descargarReporte('pedidos')""><i class=""bi bi-file-earmark-excel""></i> Exportar</button>
                    </div>
                </div>

                <div class=""data-card shadow-sm border-0"">
                    <div class=""data-table-responsive"">
                        <table class=""data-table w-100"">
                            <thead>
                                <tr>
                                    <th width=""35""></th>
                           ");
            WriteLiteral(@"         <th>Solicitud</th>
                                    <th>Proveedor</th>
                                    <th width=""120"">Estado OC</th>
                                    <th width=""170"" class=""text-end"">Acción</th>
                                </tr>
                            </thead>
                            <tbody id=""bandeja-tabla"">
                                <tr><td colspan=""5"" class=""empty-state-cell"">
                                    <div class=""compras-spinner-wrap-sm"">
                                        <div class=""compras-spinner-wrap-sm-inner"">
                                            <span class=""mini-spinner""></span> Cargando bandeja...
                                        </div>
                                    </div>
                                </td></tr>
                            </tbody>
                        </table>
                    </div>
                    <div class=""card-footer-modern scroll");
            WriteLiteral(@"-hidden"">
                        <div class=""page-info small text-muted"" id=""bandeja-resumen-items"">N registros</div>
                        <div class=""pagination-modern"" id=""bandeja-paginacion""></div>
                    </div>
                </div>

            </div>
        </div>


        <div id=""seguimiento"" class=""tab-content scroll-hidden bg-light-gray"">
            <div class=""container-fluid px-4 pt-4 pb-5"">

                <div class=""seguimiento-header-row mb-4"">
                    <div class=""d-flex align-items-start gap-3"">
                        <div class=""seguimiento-hero-icon"">
                            <i class=""bi bi-diagram-3-fill""></i>
                        </div>
                        <div>
                            <h4 class=""fw-800 m-0 text-navy-h"">Supervisión de Solicitudes</h4>
            ");
            WriteLiteral(@"                <p class=""seguimiento-hero-sub"">Bitácora, órdenes de compra y cierre por secciones colapsables.</p>
                        </div>
                    </div>
                </div>

                <div class=""data-card shadow-sm border-0 mb-4"">
                    <div class=""card-body-modern"">
                        <div class=""compras-filter-row"">
                            <select id=""sup-filter-bloque"" class=""compras-filter-select"" onchange=""supervisionFilterChanged()"">
                                <option value="""">Todos los bloques</option>
                            </select>
                            <input type=""search"" id=""sup-filter-search"" class=""compras-filter-input"" placeholder=""Proveedor, asunto o No. compra...""
                                   onkeyup=""supervisionFilterChanged()"" autocomplete=""off"">
                            <select id=""sup-filter-ord"" class=""compras-f");
            WriteLiteral(@"ilter-select"" style=""min-width:150px;"" onchange=""supervisionFilterChanged()"">
                                <option value="""">Cualquier etapa OC</option>
                                <option value=""pendiente"">Sin orden</option>
                                <option value=""bitacora"">En bitácora</option>
                                <option value=""proceso"">En proceso</option>
                                <option value=""recibido"">Recibida</option>
                                <option value=""cerrado"">Cerrada</option>
                            </select>
                            <select id=""sup-filter-dias"" class=""compras-filter-select"" style=""min-width:140px;"" onchange=""supervisionFilterChanged()"">
                                <option value="""">Cualquier antigüedad</option>
                                <option value=""hoy"">Hoy</option>
                                <option value=""semana"">Últim");
            WriteLiteral(@"a semana</option>
                                <option value=""mes"">Último mes</option>
                                <option value=""viejo"">Más de 30 días</option>
                            </select>
                            <button type=""button"" class=""compras-btn-clear"" onclick=""limpiarFiltrosSupervision()"">Limpiar</button>
                            <span id=""sup-resumen-filtros"" class=""compras-filter-count""></span>
                        </div>
                    </div>
                </div>

                 <div class=""data-card shadow-sm border-0"">
                    <div class=""data-table-responsive"">
                        <table class=""data-table w-100"">
                            <thead>
                                <tr>
                                    <th width=""35""></th>
                                    <th>SOLICITUD / FOLIO</th>
                                    <th>PROVEEDOR</th>
");
            WriteLiteral(@"                                    <th width=""120"">ESTADO OC</th>
                                    <th width=""170"" class=""text-end"">ACCIÓN</th>
                                </tr>
                            </thead>
                            <tbody id=""supervision-tabla"">
                                <tr><td colspan=""5"" class=""empty-state-cell"">
                                    <div class=""compras-spinner-wrap-sm"">
                                        <div class=""compras-spinner-wrap-sm-inner"">
                                            <span class=""mini-spinner""></span> Cargando supervisión...
                                        </div>
                                    </div>
                                </td></tr>
                            </tbody>
                        </table>
                    </div>
                    <div class=""card-footer-modern scrol");
            WriteLiteral(@"l-hidden"">
                        <div class=""page-info small text-muted"" id=""supervision-resumen-items"">N registros</div>
                        <div class=""pagination-modern"" id=""supervision-paginacion""></div>
                    </div>
                </div>


            </div>
        </div>

        <div id=""reportes"" class=""tab-content scroll-visible bg-light-gray"">
            <div class=""container-fluid px-4 pt-4 pb-5"">

                <div class=""report-hero-row mb-4"">
                    <div class=""d-flex align-items-start gap-3"">
                        <div class=""report-hero-icon"">
                            <i class=""bi bi-bar-chart-line-fill""></i>
                        </div>
                        <div>
                            <h4 class=""fw-800 m-0 text-navy-h"">Analítica y Reportes</h4>
             ");
            WriteLiteral(@"               <p class=""report-hero-sub"">Explora métricas, duplicados y anomalías por área, proveedor y método de pago.</p>
                        </div>
                    </div>
                </div>

                <div class=""report-kpi-grid mb-4"" id=""rep-kpis"">
                    <div class=""report-kpi-skeleton""><div class=""spinner""></div></div>
                </div>

                <div class=""data-card shadow-sm border-0 mb-4"">
                    <div class=""card-header-modern"">
                        <h6><i class=""bi bi-pie-chart-fill me-2""></i> Gastos por Área</h6>
                        <div class=""compras-report-role-hint"">Vista de cifras agregadas (financiero, no documental).</div>
                    </div>
                    <div class=""p-0 o-hidden"">
                        <div id=""rep-resumen"" class=""report-resumen-grid"">
        ");
            WriteLiteral(@"                    <div class=""report-resumen-skeleton""><div class=""spinner""></div></div>
                        </div>
                    </div>
                </div>

                <div class=""data-card shadow-sm border-0 mb-4"">
                    <div class=""card-header-modern"">
                        <h6>
                            <i class=""bi bi-git me-2""></i> Control Ibarrola - Duplicados de Órdenes de Compra
                            <span id=""rep-dup-count"" class=""report-section-badge report-section-badge--muted ms-2"">0</span>
                        </h6>
                        <button type=""button"" id=""rep-dup-toggle"" class=""seg-group-toggle"" onclick=""toggleDuplicados()"" aria-expanded=""false"">
                            <i class=""bi bi-chevron-right""></i>
                        </button>
                    </div>
                    <div ");
            WriteLiteral(@"class=""card-body-modern"">
                        <div class=""compras-tele-desc"">Normalización de número de factura + diferencia financiera ≤ $1.00 + mismo proveedor. Detecta cobros dobles con variante mínima.</div>
                        <div id=""rep-dup-body"" class=""d-none"">
                            <div class=""data-table-responsive"">
                                <table class=""data-table w-100"">
                                    <thead><tr><th>Diferencia</th><th>No. Compra Original</th><th>No. Compra Duplicado</th><th>Proveedor</th><th>Monto Ambos</th><th>Acción</th></tr></thead>
                                    <tbody id=""rep-dup-tabla"">
                                        <tr><td colspan=""6"" class=""empty-state-cell"">Presiona ""Control Ibarrola"" para cargar.</td></tr>
                    ");
            WriteLiteral(@"                </tbody>
                                </table>
                            </div>
                        </div>
                    </div>
                </div>

                <div class=""data-card shadow-sm border-0 mb-4"">
                    <div class=""card-header-modern"">
                        <h6>
                            <i class=""bi bi-arrow-left-right me-2""></i> Mapeo Bitácoras — Órdenes de Compra (1:N)
                            <span id=""rep-mapeos-count"" class=""report-section-badge report-section-badge--muted ms-2"">0</span>
                        </h6>
                        <button type=""button"" id=""rep-mapeos-toggle"" class=""seg-group-toggle"" aria-expanded=""false"" onclick=""toggleMapeos()"">
                            <i class=""bi bi-chevron-right""></i>
                        </button>
                    </div>
   ");
            WriteLiteral(@"                 <div class=""compras-mapeos-body d-none"" id=""rep-mapeos-body"">
                        <div id=""rep-mapeos-content"" class=""compras-empty-hint"">
                            <i class=""bi bi-chevron-right""></i> Haz clic para cargar las bitácoras con múltiples órdenes de compra.
                        </div>
                    </div>
                </div>

                <div class=""data-card shadow-sm border-0 mb-4"">
                    <div class=""card-header-modern"">
                        <h6><i class=""bi bi-exclamation-triangle-fill me-2""></i> Pagos Duplicados</h6>
                    </div>
                    <div class=""data-table-responsive"">
                        <table class=""data-table w-100"">
                            <thead><tr><th>Compra</th><th>Proveedor</th><th>Monto</th><th>Motivo</");
            WriteLiteral(@"th></tr></thead>
                            <tbody id=""rep-pagos-dup-tabla""><tr><td colspan=""4"" class=""empty-state-cell"">Sin datos.</td></tr></tbody>
                        </table>
                    </div>
                </div>

                <div class=""report-kpi-grid mb-4"">
                    <a href=""/Indicadores"" class=""data-card shadow-sm border-0 report-kpi-card"" onclick=""nscg.HttpSE.BP(event)"" style=""text-decoration:none;"">
                        <div class=""report-kpi-icon""><i class=""bi bi-speedometer2""></i></div>
                        <div class=""report-kpi-content"">
                            <h3 class=""report-kpi-value m-0"">Centro de Indicadores</h3>
                            <p class=""report-kpi-label m-0"">Dashboard profesional con KPIs, gráficos y reportes</p>
                        </div>
                    </a>
              ");
            WriteLiteral(@"      <a href=""/Reportes"" class=""data-card shadow-sm border-0 report-kpi-card"" target=""_blank"" style=""text-decoration:none;"">
                        <div class=""report-kpi-icon"" style=""background:linear-gradient(135deg,#8b5cf6,#a78bfa);""><i class=""bi bi-file-earmark-bar-graph""></i></div>
                        <div class=""report-kpi-content"">
                            <h3 class=""report-kpi-value m-0"">Reportes Avanzados</h3>
                            <p class=""report-kpi-label m-0"">Historial, presupuestos, exportación a Excel (nueva pestaña)</p>
                        </div>
                    </a>
                </div>

            </div>
        </div>
    </div>
</div>
");
#nullable restore
#line 530 "/Users/usuario/Enlace-Comercial/EnlaceWeb/Modulos/Compras/Views/AdminCompras.cshtml"

#line default
#line hidden
#nullable disable
            DefineSection("Scripts", async() => {
                WriteLiteral("\r\n");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "4da31f13befd1ade0fa8c57b5d86a9e535134fb52ee5bc50bcf3c6fa53be19a67619", async() => {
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
                AddHtmlAttributeValue("", 2405, cspNonce, 2405, 19, false);
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "4da31f13befd1ade0fa8c57b5d86a9e535134fb52ee5bc50bcf3c6fa53be19a67622477", async() => {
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
                AddHtmlAttributeValue("", 2447, cspNonce, 2447, 19, false);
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
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/js/compras/compras.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_1 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/js/compras/admin.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
    }
}
#pragma warning restore 1591
