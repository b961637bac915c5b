#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_IndexCliente), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/IndexCliente.cshtml")]

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_IndexCliente), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/IndexCliente.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Localization;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    using Microsoft.AspNetCore.Authorization;
    using Microsoft.AspNetCore.Mvc.RazorPages;
    using Microsoft.Playwright;
    using System.Security.Claims;
    using System.Security.Cryptography;
    using Microsoft.AspNetCore.Mvc.TagHelpers;

    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/IndexCliente.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_EnlaceComercialPro_IndexCliente : Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            Layout = "~/Views/Shared/_Layout.cshtml";
            ViewData["Title"] = "Mi Panel";
            ViewData["MenuActivo"] = "Inicio";

            var metrics = ViewBag.Metricas as EnlaceComercialPro.Models.DashboardMetrics ?? new EnlaceComercialPro.Models.DashboardMetrics();
            var Avisos = ViewBag.Avisos as IEnumerable<EnlaceComercialPro.Models.Aviso> ?? new List<EnlaceComercialPro.Models.Aviso>();
            int mesSeleccionado = (int)(ViewBag.MesSeleccionado ?? DateTime.Now.Month);
            int anioSeleccionado = (int)(ViewBag.AnioSeleccionado ?? DateTime.Now.Year);
            string periodoSettled = $"{anioSeleccionado}-{mesSeleccionado:D2}";

            var permisos = User.Claims.FirstOrDefault(c => c.Type == "Permisos")?.Value ?? "";
            bool esFull = permisos.Contains("Dash_Cliente_Full") || User.IsInRole("Admin") || User.IsInRole("Staff");
            bool canVentas = esFull || permisos.Contains("Dash_Ventas");
            bool canCobranza = esFull || permisos.Contains("Dash_Cobranza");
            bool canVencido = esFull || permisos.Contains("Dash_Vencido");
            bool canCR = esFull || permisos.Contains("Dash_CR");
            bool canAvisos = esFull || permisos.Contains("Dash_Avisos");
            WriteLiteral("\r\n");
            DefineSection("Styles", async() => {
                WriteLiteral(@"
    <!-- Reutilizamos los estilos del Dashboard Admin (Index.cshtml) -->
    <style>
        :root {
            --p-bg: #f8fafc;
            --p-card: #ffffff;
            --p-border: #e2e8f0;
            --p-accent: #3b82f6;
            --p-success: #10b981;
            --p-danger: #f43f5e;
            --p-text: #1e293b;
        }

        .main-content { background-color: var(--p-bg) !important; padding: 2rem !important; }
        .filter-box { background: white; padding: 0.5rem 1rem; border-radius: 12px; border: 1px solid var(--p-border); display: flex; align-items: center; gap: 10px; }
        .btn-icon-sm { width: 28px; height: 28px; border-radius: 50%; border: none; background: white; display: flex; align-items: center; justify-content: center; transition: all 0.2s; box-shadow: 0 2px 5px rgba(0,0,0,0.05); }
        .btn-icon-sm:hover { background: var(--p-accent); color: white !important; }
        
        .kpi-card { background: white; padding: 1.5rem; border-radius: 16px; border: 1px solid #f1f5f9; display: flex; align-items: center; gap: 1.25rem; cursor: pointer; transition: all 0.2s ease; }
        .kpi-card:hover { transform: translateY(-4px); box-shadow: 0 10px 25px rgba(0,0,0,0.06); border-color: var(--p-accent); }
        .kpi-row { display: grid; grid-template-columns: repeat(auto-fit, minmax(240px, 1fr)); gap: 1.5rem; margin-bottom: 2rem; }
        .kpi-icon { width: 44px; height: 44px; border-radius: 10px; display: flex; align-items: center; justify-content: center; font-size: 1.25rem; }
        
        .kpi-compound { display: flex; border: 1px solid var(--p-border); border-radius: 16px; background: white; grid-column: span 2; min-height: 180px; }
        .kpi-compound-main { flex: 1.2; padding: 1.75rem; border-right: 1px solid #f1f5f9; cursor: pointer; }
        .kpi-compound-footer { flex: 1; display: flex; flex-direction: column; background: #fafbfc; }
        .kpi-compound-sub { flex: 1; padding: 0.75rem 1.5rem; display: flex; align-items: center; gap: 1rem; cursor: pointer; border-bottom: 1px solid #f1f5f9; }
        .kpi-compound-sub:last-child { border-bottom: none; }
        .kpi-compound-sub:hover { background: #f1f5f9; }

        .rank-container { max-height: 500px; overflow-y: auto; }
        .rank-item { display: flex; flex-direction: column; gap: 4px; padding: 0.6rem 0.75rem; border-radius: 10px; cursor: pointer; transition: all 0.2s ease; }
        .rank-item:hover { background-color: #f8fafc; transform: translateX(5px); }
        .progress-bar-container { height: 6px; background: #f1f5f9; border-radius: 10px; overflow: hidden; }
        .progress-bar-fill { height: 100%; border-radius: 10px; }
        .bg-sales { background: #3b82f6; }
        .bg-cr { background: #10b981; }

        .notice-card { border-left: 4px solid #3b82f6; background: #fff; border-radius: 12px; padding: 1.25rem; margin-bottom: 1rem; border: 1px solid #f1f5f9; }
        .notice-urgent { border-left-color: #f43f5e; background: #fffafb; }
        
        .lower-grid { display: grid; grid-template-columns: 2fr 1fr; gap: 1.5rem; }
        @media (max-width: 1200px) { .lower-grid { grid-template-columns: 1fr; } }
    </style>
");
            }
            );
            WriteLiteral("\r\n");
            DefineSection("HeaderActions", async() => {
                WriteLiteral("\r\n    <div class=\"filter-box shadow-sm border-0 py-1 px-2 d-flex align-items-center gap-1\" style=\"background: rgba(255,255,255,0.9); border-radius: 30px;\">\r\n        <button class=\"btn btn-icon-sm hover-scale me-1\" onclick=\"cambiarAnio(-1)\"><i class=\"fa fa-angles-left text-primary small\"></i></button>\r\n        <button class=\"btn btn-icon-sm hover-scale me-1\" onclick=\"cambiarMes(-1)\"><i class=\"fa fa-chevron-left text-primary small\"></i></button>\r\n        <button class=\"btn btn-icon-sm hover-scale me-2\" onclick=\"irMesActual()\"><i class=\"fa fa-home text-primary small\"></i></button>\r\n        <div class=\"d-flex align-items-center gap-1 ps-2 border-start\">\r\n            <input type=\"month\" id=\"periodoGlobal\" class=\"form-control form-control-sm border-0 fw-bold bg-transparent p-0 shadow-none text-primary\" \r\n                   style=\"width: 110px; font-size: 0.95rem;\" value=\"");
                Write(periodoSettled);
                WriteLiteral("\" onchange=\"cambiarPeriodo(this.value)\" />\r\n        </div>\r\n        <button class=\"btn btn-icon-sm hover-scale ms-1\" onclick=\"cambiarMes(1)\"><i class=\"fa fa-chevron-right text-primary small\"></i></button>\r\n        <button class=\"btn btn-icon-sm hover-scale ms-1\" onclick=\"cambiarAnio(1)\"><i class=\"fa fa-angles-right text-primary small\"></i></button>\r\n    </div>\r\n");
            }
            );
            WriteLiteral("\r\n<div class=\"dash-welcome mb-4\">\r\n");
            var claimNombres = User.Claims.FirstOrDefault(c => c.Type == ClaimTypes.GivenName)?.Value ?? User.Identity!.Name;
            WriteLiteral("    <h3 class=\"fw-800 text-dark mb-1\">¡Hola, ");
            Write(claimNombres);
            WriteLiteral("!</h3>\r\n    <p class=\"text-muted small\">Resumen detallado de tus facturas, pagos y contra recibos con ZALSAZO.</p>\r\n</div>\r\n\r\n<!-- KPIs Row -->\r\n<div class=\"kpi-row\">\r\n");
            if (canVentas) {
                WriteLiteral(@"        <div class=""kpi-card"" onclick=""verDetalleKPI('ventas')"">
            <div class=""kpi-icon bg-primary bg-opacity-10 text-primary""><i class=""fa fa-file-invoice-dollar""></i></div>
            <div>
                <div class=""text-muted small fw-bold uppercase"" style=""font-size: 0.65rem;"">COMPRAS DEL MES</div>
                <div class=""h4 fw-800 mb-0"">");
                Write(metrics.VentasMes.ToString("C0"));
                WriteLiteral("</div>\r\n                <div class=\"small text-muted mt-1\">Acumulado Año: ");
                Write(metrics.VentasAño.ToString("C0"));
                WriteLiteral("</div>\r\n            </div>\r\n        </div>\r\n");
            }
            WriteLiteral("    \r\n");
            if (canCobranza) {
                WriteLiteral(@"        <div class=""kpi-card"" onclick=""verDetalleKPI('pagos')"">
            <div class=""kpi-icon bg-success bg-opacity-10 text-success""><i class=""fa fa-hand-holding-dollar""></i></div>
            <div>
                <div class=""text-muted small fw-bold uppercase"" style=""font-size: 0.65rem;"">PAGOS REGISTRADOS (MES)</div>
                <div class=""h4 fw-800 mb-0 text-success"">");
                Write(metrics.CobranzaMes.ToString("C0"));
                WriteLiteral("</div>\r\n                <div class=\"small text-muted mt-1\">Acumulado Año: ");
                Write(metrics.CobranzaAño.ToString("C0"));
                WriteLiteral("</div>\r\n            </div>\r\n        </div>\r\n");
            }
            WriteLiteral("\r\n");
            if (canVencido) {
                WriteLiteral(@"        <div class=""kpi-card"" onclick=""verDetalleKPI('vencido-facturas')"">
            <div class=""kpi-icon bg-danger bg-opacity-10 text-danger""><i class=""fa fa-file-circle-exclamation""></i></div>
            <div>
                <div class=""text-muted small fw-bold uppercase"" style=""font-size: 0.65rem;"">FACTURAS VENCIDAS SIN C.R.</div>
                <div class=""h4 fw-800 mb-0 text-danger"">");
                Write(metrics.SaldoVencidoFacturas.ToString("C0"));
                WriteLiteral("</div>\r\n                <div class=\"small text-muted mt-1\">Pendiente de documentar</div>\r\n            </div>\r\n        </div>\r\n");
            }
            WriteLiteral("\r\n");
            if (canCR) {
                WriteLiteral(@"        <div class=""kpi-compound"">
            <div class=""kpi-compound-main"" onclick=""verDetalleKPI('total-cr')"">
                <div class=""kpi-icon bg-light text-dark shadow-sm border""><i class=""fa fa-layer-group""></i></div>
                <div class=""text-muted small fw-bold uppercase"" style=""font-size: 0.65rem;"">TOTAL EN CONTRA RECIBOS</div>
                <div class=""h4 fw-800 mb-0"">");
                Write(metrics.SaldoTotalCR.ToString("C0"));
                WriteLiteral(@"</div>
                <div class=""small text-muted mt-1"">Saldo en proceso de pago</div>
            </div>
            <div class=""kpi-compound-footer"">
                <div class=""kpi-compound-sub"" onclick=""verDetalleKPI('vigente-cr')"">
                    <i class=""fa fa-calendar-check text-success""></i>
                    <div>
                        <div class=""small text-muted fw-bold"" style=""font-size: 0.6rem;"">VIGENTES</div>
                        <div class=""fw-800 text-success"">");
                Write(metrics.SaldoVigenteCR.ToString("C0"));
                WriteLiteral(@"</div>
                    </div>
                </div>
                <div class=""kpi-compound-sub"" onclick=""verDetalleKPI('vencido-cr')"">
                    <i class=""fa fa-calendar-times text-danger""></i>
                    <div>
                        <div class=""small text-muted fw-bold"" style=""font-size: 0.6rem;"">VENCIDOS</div>
                        <div class=""fw-800 text-danger"">");
                Write(metrics.SaldoVencidoCR.ToString("C0"));
                WriteLiteral("</div>\r\n                    </div>\r\n                </div>\r\n            </div>\r\n        </div>\r\n");
            }
            WriteLiteral("</div>\r\n\r\n");
            if (canVentas || canCobranza) {
                WriteLiteral(@"    <!-- Monthly Performance Table -->
    <div class=""card border-0 shadow-sm mb-4"" style=""border-radius: 16px;"">
        <div class=""card-header bg-white border-0 pt-4 px-4"">
            <h5 class=""fw-800 mb-0""><i class=""fa fa-chart-bar text-muted me-2""></i>Historial de Operaciones (");
                Write(anioSeleccionado);
                WriteLiteral(@")</h5>
        </div>
        <div class=""card-body px-4 pb-4"">
            <div class=""table-responsive"">
                <table class=""table table-bordered align-middle text-center mb-0"" style=""border-color: #f1f5f9;"">
                    <thead class=""bg-light"">
                        <tr>
                            <th class=""text-start bg-white border-0 py-3"" style=""font-size: 0.65rem; color: #64748b; text-transform: uppercase;"">MES</th>
");
                foreach(var m in metrics.AcumuladoMensual) {
                    WriteLiteral("                                <th class=\"");
                    Write(m.Mes == mesSeleccionado ? "bg-primary text-white" : "text-dark");
                    WriteLiteral(" py-3\" style=\"min-width: 100px; font-size: 0.75rem; font-weight: 800;\">");
                    Write(m.NombreMes.ToUpper());
                    WriteLiteral("</th>\r\n");
                }
                WriteLiteral(@"                        </tr>
                    </thead>
                    <tbody>
");
                if (canVentas) {
                    WriteLiteral(@"                            <tr>
                                <td class=""text-start fw-800 text-muted px-3"" style=""font-size: 0.6rem;"">COMPRAS</td>
");
                    foreach(var m in metrics.AcumuladoMensual) {
                        WriteLiteral("                                    <td class=\"fw-800 text-primary\" style=\"font-size: 0.8rem;\">");
                        Write(m.Ventas.ToString("C0"));
                        WriteLiteral("</td>\r\n");
                    }
                    WriteLiteral("                            </tr>\r\n");
                }
                if (canCobranza) {
                    WriteLiteral(@"                            <tr>
                                <td class=""text-start fw-800 text-muted px-3"" style=""font-size: 0.6rem;"">PAGOS</td>
");
                    foreach(var m in metrics.AcumuladoMensual) {
                        WriteLiteral("                                    <td class=\"fw-800 text-success\" style=\"font-size: 0.8rem;\">");
                        Write(m.Cobranza.ToString("C0"));
                        WriteLiteral("</td>\r\n");
                    }
                    WriteLiteral("                            </tr>\r\n");
                }
                WriteLiteral(@"                    </tbody>
                </table>
            </div>
        </div>
    </div>
");
            }
            WriteLiteral(@"
<div class=""lower-grid"">
    <!-- Analysis and Notices -->
    <div class=""d-flex flex-column gap-4"">
");
            if (canVentas || canCobranza || canVencido || canCR) {
                WriteLiteral(@"            <!-- Smart Analysis -->
            <div class=""card border-0 shadow-sm p-4"" style=""border-radius: 16px;"">
                <h5 class=""fw-800 mb-3""><i class=""fa fa-brain text-primary me-2""></i>Análisis Inteligente</h5>
                <div class=""alert alert-primary bg-opacity-10 border-0 p-3"" style=""border-radius: 12px; border-left: 4px solid var(--p-accent) !important;"">
                    <div class=""text-muted"" style=""font-size: 0.85rem; line-height: 1.6;"">
                        ");
                Write(Html.Raw(GetRecomendacionInteligente(metrics, canVentas, canCobranza, canVencido, canCR)));
                WriteLiteral("\r\n                    </div>\r\n                </div>\r\n            </div>\r\n");
            }
            WriteLiteral("\r\n");
            if (canAvisos) {
                WriteLiteral(@"            <!-- Avisos Section -->
            <div class=""card border-0 shadow-sm p-4"" style=""border-radius: 16px;"">
                <h5 class=""fw-800 mb-4""><i class=""fa fa-megaphone text-primary me-2""></i>Avisos y Notificaciones</h5>
");
                if (!Avisos.Any()) {
                    WriteLiteral("                    <div class=\"text-center py-4 text-muted small\"><i class=\"fa fa-info-circle me-1\"></i> No hay avisos recientes.</div>\r\n");
                } else {
                    foreach(var n in Avisos) {
                        WriteLiteral("                        <div class=\"");
                        Write($"notice-card {(n.Prioridad == 2 ? "notice-urgent" : "")}");
                        WriteLiteral("\">\r\n                            <div class=\"d-flex justify-content-between align-items-center mb-2\">\r\n                                <h6 class=\"fw-bold m-0\">");
                        Write(n.Titulo);
                        WriteLiteral("</h6>\r\n                                <span class=\"text-muted small\">");
                        Write(n.FechaPublicacion.ToString("dd MMM"));
                        WriteLiteral("</span>\r\n                            </div>\r\n                            <p class=\"small text-muted m-0\">");
                        Write(n.Contenido);
                        WriteLiteral("</p>\r\n");
                        if (n.Prioridad == 2) {
                            WriteLiteral(" <span class=\"badge bg-danger mt-2\">URGENTE</span> ");
                        }
                        WriteLiteral("                        </div>\r\n");
                    }
                }
                WriteLiteral("            </div>\r\n");
            }
            WriteLiteral("    </div>\r\n\r\n");
            if (canVentas) {
                WriteLiteral(@"        <!-- Right Column: Ranking or Plant distribution -->
        <div class=""card border-0 shadow-sm p-4"" style=""border-radius: 16px;"">
            <h5 class=""fw-800 mb-4""><i class=""fa fa-industry text-muted me-2""></i>Distribución por Planta</h5>
            <div class=""rank-container"">
");
                if (!metrics.TopClientesUnified.Any()) {
                    WriteLiteral("                    <div class=\"text-center py-5 text-muted small\">Sin datos de plantas en este periodo.</div>\r\n");
                } else {
                    foreach(var c in metrics.TopClientesUnified) {
                        WriteLiteral(@"                        <div class=""rank-item border-bottom mb-2 pb-3"">
                            <div class=""d-flex justify-content-between mb-2"">
                                <span class=""fw-800 small text-uppercase"">");
                        Write(c.Nombre);
                        WriteLiteral("</span>\r\n                                <span class=\"fw-800 text-primary\">");
                        Write(c.MontoFactura.ToString("C0"));
                        WriteLiteral(@"</span>
                            </div>
                            <div class=""progress-bar-container"">
                                <div class=""progress-bar-fill bg-sales"" style=""width: ");
                        Write(c.MontoFactura > 0 ? "100" : "0");
                        WriteLiteral("%\"></div>\r\n                            </div>\r\n                        </div>\r\n");
                    }
                }
                WriteLiteral("            </div>\r\n        </div>\r\n");
            }
            WriteLiteral(@"</div>

<!-- Modal Genérico para Detalles -->
<div class=""modal fade"" id=""modalDetalle"" tabindex=""-1"" aria-hidden=""true"">
    <div class=""modal-dialog modal-lg modal-dialog-centered"">
        <div class=""modal-content border-0 shadow-lg"" style=""border-radius: 20px;"">
            <div class=""modal-header border-0 pb-0"">
                <h5 class=""modal-title fw-bold"" id=""modalTitle"">Detalle</h5>
                <button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button>
            </div>
            <div class=""modal-body"">
                <div class=""table-responsive border rounded-3 mt-2"">
                    <table class=""table table-hover align-middle mb-0"">
                        <thead class=""bg-light"">
                            <tr class=""small text-muted"">
                                <th>FOLIO</th>
                                <th>FECHA</th>
                                <th class=""text-end"">MONTO</th>
                                <th class=""text-center"">");
            WriteLiteral(@"ESTADO</th>
                            </tr>
                        </thead>
                        <tbody id=""modalBody""></tbody>
                    </table>
                </div>
            </div>
        </div>
    </div>
</div>

");
            DefineSection("Scripts", async() => {
                WriteLiteral(@"
    <script>
        function cambiarPeriodo(val) {
            if (!val) return;
            const [anio, mes] = val.split('-');
            window.location.href = `/api/EnlaceComercialPro/inicio?anio=${anio}&mes=${mes}`;
        }
        function cambiarMes(delta) {
            const [anio, mes] = document.getElementById('periodoGlobal').value.split('-').map(Number);
            const d = new Date(anio, (mes - 1) + delta, 1);
            cambiarPeriodo(`${d.getFullYear()}-${String(d.getMonth() + 1).padStart(2, '0')}`);
        }
        function cambiarAnio(delta) {
            const [anio, mes] = document.getElementById('periodoGlobal').value.split('-').map(Number);
            cambiarPeriodo(`${anio + delta}-${String(mes).padStart(2, '0')}`);
        }
        function irMesActual() {
            const d = new Date();
            cambiarPeriodo(`${d.getFullYear()}-${String(d.getMonth() + 1).padStart(2, '0')}`);
        }

        async function verDetalleKPI(tipo) {
            const modal = new bootstrap.Modal(document.getElementById('modalDetalle'));
            const contain" +
                    "er = document.getElementById('modalBody');\r\n            const title = document.getElementById('modalTitle');\r\n            \r\n            const titles = {\r\n                \'ventas\': \'Mis Compras del Mes\',\r\n                \'pagos\': \'Pagos Registrados\',\r\n                \'vencido-facturas\': \'Facturas Vencidas sin Contra Recibo\',\r\n                \'vencido-cr\': \'Contra Recibos Vencidos\',\r\n                \'vigente-cr\': \'Contra Recibos Vigentes\',\r\n                \'total-cr\': \'Total Contra Recibos\'\r\n            };\r\n            \r\n            const endpoints = {\r\n                \'ventas\': \'facturas-periodo\',\r\n                \'pagos\': \'pagos-periodo\',\r\n                \'vencido-facturas\': \'vencido-facturas-detalle\',\r\n                \'vencido-cr\': \'vencido-cr-detalle\',\r\n                \'vigente-cr\': \'vigente-cr-detalle\',\r\n                \'total-cr\': \'total-cr-detalle\'\r\n            };\r\n\r\n            title.innerText = titles[tipo] || \'Detalle\';\r\n            container.innerHTML" +
                    " = `<tr><td colspan=\"4\" class=\"text-center py-5\"><div class=\"spinner-border text-primary\"></div></td></tr>`;\r\n            modal.show();\r\n\r\n            const [anio, mes] = document.getElementById(\'periodoGlobal\').value.split(\'-\');\r\n            try {\r\n                const res = await fetch(`/api/EnlaceComercialPro/inicio/${endpoints[tipo]}?mes=${mes}&anio=${anio}`);\r\n                const data = await res.json();\r\n                \r\n                if (data.length === 0) {\r\n                    container.innerHTML = `<tr><td colspan=\"4\" class=\"text-center py-5 text-muted\">No hay registros para mostrar.</td></tr>`;\r\n                    return;\r\n                }\r\n\r\n                container.innerHTML = data.map(d => `\r\n                    <tr>\r\n                        <td class=\"fw-bold\">${d.folio}</td>\r\n                        <td class=\"small text-muted\">${new Date(d.fecha).toLocaleDateString()}</td>\r\n                        <td class=\"text-end fw-bold\">${new Int" +
                    "l.NumberFormat(\'es-MX\', {style:\'currency\', currency:\'MXN\'}).format(d.monto)}</td>\r\n                        <td class=\"text-center\">\r\n                            <span class=\"badge rounded-pill bg-${d.estado === \'Pagado\' || d.estado === \'Vigente\' ? \'success\' : \'danger\'} bg-opacity-10 text-${d.estado === \'Pagado\' || d.estado === \'Vigente\' ? \'success\' : \'danger\'} border border-${d.estado === \'Pagado\' || d.estado === \'Vigente\' ? \'success\' : \'danger\'} px-3\">\r\n                                ${d.estado}\r\n                            </span>\r\n                        </td>\r\n                    </tr>\r\n                `).join(\'\');\r\n            } catch (e) {\r\n                container.innerHTML = `<tr><td colspan=\"4\" class=\"text-center py-5 text-danger\">Error al cargar datos.</td></tr>`;\r\n            }\r\n        }\r\n    </script>\r\n");
            }
            );
        }
        #pragma warning restore 1998

        public string GetRecomendacionInteligente(EnlaceComercialPro.Models.DashboardMetrics m, bool canVentas, bool canCobranza, bool canVencido, bool canCR) {
            var analisis = new List<string>();

            if (canVentas && m.VentasMesAnteriorAnio > 0) {
                var crecimientoVentas   = (m.VentasMes - m.VentasMesAnteriorAnio) * 100 / m.VentasMesAnteriorAnio;
                var etiquetaComparativo = m.EsComparativoMTD ? " (al mismo día)" : "";
                if (crecimientoVentas < -10) analisis.Add($"<i class='fa fa-chart-line text-danger me-2'></i><b>Baja en Compras:</b> Estas adquiriendo {Math.Abs(crecimientoVentas):F0}% menos que el año pasado{etiquetaComparativo}.");
                else if (crecimientoVentas > 10) analisis.Add($"<i class='fa fa-rocket text-success me-2'></i><b>Crecimiento en Compras:</b> Tus requisiciones subieron {crecimientoVentas:F0}% vs año pasado{etiquetaComparativo}.");
            }

            if (canCobranza && canVentas && m.VentasMes > 0 && (m.CobranzaMes / m.VentasMes) < 0.7m) {
                analisis.Add("<i class='fa fa-hand-holding-usd text-warning me-2'></i><b>Pendiente de Pago:</b> Tus pagos registrados este mes son menores al total facturado. Revisa tus CRs por vencer.");
            }

            if (canVencido && m.SaldoVencidoFacturas > 0) {
                analisis.Add("<i class='fa fa-file-contract text-warning me-2'></i><b>Facturas Sueltas:</b> Tienes facturas vencidas sin Contra Recibo asignado. Favor de contactar a crédito.");
            }

            if (canCR) {
                decimal totalCR = m.SaldoVigenteCR + m.SaldoVencidoCR;
                if (totalCR > 0 && (m.SaldoVencidoCR / totalCR) > 0.25m) {
                    analisis.Add("<i class='fa fa-exclamation-triangle text-danger me-2'></i><b>Pagos Vencidos:</b> Más del 25% de tus Contra Recibos están fuera de fecha. Evita suspensión de servicio.");
                }
            }

            if (!analisis.Any()) analisis.Add("<i class='fa fa-check-circle text-success me-2'></i><b>Cuenta al Corriente:</b> Tu estado de cuenta con ZALSAZO se encuentra saludable.");
            return string.Join("<hr class='opacity-5 my-2'>", analisis);
        }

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
