#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_ListaPreciosAdmin), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/ListaPreciosAdmin.cshtml")]

namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Threading.Tasks;
    using Dapper;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    using Microsoft.Extensions.Configuration;

    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadata("Identifier", "/Views/EnlaceComercialPro/ListaPreciosAdmin.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdate]
    internal sealed class Views_EnlaceComercialPro_ListaPreciosAdmin : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            Layout = "~/Views/Shared/_Layout.cshtml";
            ViewData["Title"] = "Espejo Lista de Precios";
            ViewData["MenuActivo"] = "ListaPrecios";
            string nombreEmpresa = Configuration["AppSettings:EmpresaNombre"]?.ToUpper() ?? "MI EMPRESA";
            try 
            {
                using var conn = new Microsoft.Data.SqlClient.SqlConnection(EnlaceComercialPro.Services.SecureConfigService.Decrypt(Configuration.GetConnectionString("ConexionZALSAZO") ?? ""));
                var rfcData = conn.QueryFirstOrDefault<string>("SELECT TOP 1 OfficialName FROM orgBusinessEntity WITH(NOLOCK) WHERE IsOwned = 1");
                if(!string.IsNullOrWhiteSpace(rfcData)) nombreEmpresa = rfcData.ToUpper();
            } 
            catch {}

            WriteLiteral("\r\n");
            WriteLiteral("\r\n");
            DefineSection("Styles", async() => {
                WriteLiteral(@"
    <style>
        /* ===== ESTILOS ESPEJO (COPIA FIEL DE LISTAPRECIOSCLIENTE) ===== */
        .report-container {
            background-color: #fff;
            padding: 25px;
            border-radius: 4px;
            box-shadow: 0 0 15px rgba(0,0,0,0.07);
            position: relative;
            overflow: hidden;
            margin-top: 20px;
        }
        .report-container::before {
            content: """);
                Write(nombreEmpresa);
                WriteLiteral(@" - OFICIAL"";
            position: absolute;
            top: 55%; left: 50%;
            transform: translate(-50%, -50%) rotate(-35deg);
            font-size: 80pt;
            color: rgba(61,137,158,0.04);
            z-index: 0; white-space: nowrap;
            pointer-events: none; font-weight: bold;
        }
        .report-header, .banner-company, .report-client, .price-grid, .report-footer {
            position: relative; z-index: 1;
        }

        .report-header { width: 100%; border-collapse: collapse; margin-bottom: 0; border: 1px solid #333; }
        .report-header td { padding: 10px; vertical-align: middle; border: 1px solid #333; }
        .report-logo { width: 20%; text-align: center; }
        .report-logo img { max-height: 65px; max-width: 100%; object-fit: contain; }
        .report-title { width: 45%; text-align: center; font-size: 15pt; font-weight: bold; background: #f8f9fa; }
        .report-meta { width: 35%; font-size: 8.5pt; }
        .report-meta div { display: flex; justify-content: space-between; margin-bottom: 3px; }
        .report-meta b { color: #555; }

        .banner-company {
            background: #d90429; color: white;
            text-align: center; padding: 6px;
            font-weight: bold; font-size: 10pt;
            letter-spacing: 1.5px; text-transform: uppercase;
        }
        .report-client {
            padding: 10px; border: 1px solid #333;
            border-top: none; background: #fdfdfd;
            margin-bottom: 18px; text-align: center;
        }
        .client-name { font-size: 13pt; font-weight: bold; color: #ef233c; text-transform: uppercase; }

        .price-grid { width: 100%; border-collapse: collapse; border: 1px solid #333; }
        .price-grid th {
            background: #f2f2f2; color: #333;
            font-weight: bold; text-transform: uppercase;
            font-size: 8pt; padding: 8px 6px;
            border: 1px solid #333; text-align: center;
        }
        .price-grid td { padding: 6px 7px; border: 1px solid #ddd; font-size: 8pt; vertical-align: middle; }
        .price-grid tr:nth-child(even) { background-color: #fafafa; }
        .price-grid tr:hover { background-color: #f0f5ff; }


        .text-center { text-align: center !important; }
        .text-right  { text-align: right  !important; }
        .fw-bold     { font-weight: bold   !important; }
        .money { font-family: 'Courier New', Courier, monospace; font-weight: bold; font-size: 10.5pt; }

        /* Controles de Administrador */
        .admin-bar {
            background: #ffffff;
            padding: 12px 18px;
            border-radius: 12px;
            display: flex;
            flex-wrap: wrap;
            gap: 12px;
            align-items: center;
            justify-content: space-between;
            margin-bottom: 10px;
            border: 1px solid #ddd;
        }
        .modal-body { max-height: 450px; overflow-y: auto; }
        .log-date { font-size: 0.7rem; color: #999; }
        .log-badge-excel { background: #d1fae5; color: #065f46; border: 1px solid #10b981; }
        .log-badge-print { background: #fee2e2; color: #991b1b; border: 1px solid #ef4444; }
        .badge-log { border-radius: 4px; padding: 2px 6px; font-weight: 600; font-size: 0.7rem; }
        .search-report { max-width: 250px; border-radius: 20px; padding-left: 35px; font-size: 9pt; }
        .search-icon { position: absolute; left: 12px; top: 50%; transform: translateY(-50%); color: #6c757d; }

        .report-footer {
            margin-top: 20px; padding-top: 15px; border-top: 1px solid #eee;
            font-size: 8pt; color: #999; text-align: center;
        }

        @media print {
            .sidebar, .header-bar, .admin-bar, .no-print { display: none !important; }
            body { background: white !important; margin: 0; padding: 0; }
            .main-content { padding: 0 !important; width: 100% !important; margin: 0 !important; }
            .report-container { box-shadow: none !important; padding: 5px 0 !important; border:none !important; }
            .price-grid { border: 1px solid #000; table-layout: fixed; }
            .price-grid th { font-size: 7pt !important; padding: 3px 4px !important; border: 1px solid #000 !important; }
            .price-grid td { font-size: 7.5pt !important; padding: 2px 4px !important; border: 1px solid #000 !important; }
            .money { font-size: 8pt !important; }
            .banner-company {
                background: none !important; color: #0d6efd !important;
                border-top: 1px solid #000; border-bottom: 1px solid #000;
                padding: 4px 0 !important; font-size: 9pt !important;
            }
            .report-client { margin-bottom: 8px; padding: 5px; }
            .client-name { font-size: 11pt !important; }
            .report-header td { padding: 6px !important; }
            .report-title { font-size: 12pt !important; }
            /* Límite de 150 productos solicitado */
            #tbodyPrecios tr:nth-child(n+151) { display: none !important; }
        }

        .badge-mayoreo {
            display: inline-block;
            background: linear-gradient(135deg, #FFD700 0%, #FFA500 100%);
            color: #000;
            font-size: 0.65rem;
            font-weight: 800;
            padding: 2px 6px;
            border-radius: 10px;
            margin-left: 6px;
            box-shadow: 0 2px 4px rgba(255,165,0,0.3);
            cursor: help;
            border: 1px solid #FF8C00;
            text-transform: uppercase;
            letter-spacing: 0.5px;
        }
        .desc-prod { display: flex; align-items: center; justify-content: space-between; }
    </style>
");
            }
            );
            WriteLiteral("\r\n<script src=\"https://cdnjs.cloudflare.com/ajax/libs/xlsx/0.18.5/xlsx.full.min.js\"></script>\r\n\r\n<div class=\"container-fluid px-0\">\r\n\r\n    <!-- BARRA DE ADMINISTRACIÓN (No sale en impresión) -->\r\n    <div class=\"admin-bar no-print shadow-sm\">\r\n        <div class=\"d-flex align-items-center gap-3\">\r\n            <div class=\"position-relative\">\r\n                <i class=\"bi bi-person-circle search-icon text-primary\"></i>\r\n                <select id=\"selClienteId\" class=\"form-select form-select-sm\" style=\"width:320px; padding-left:35px; border-radius:10px; font-weight:600;\"\r\n                        onchange=\"cambiarCliente()\">\r\n                    <option");
            BeginWriteAttribute("value", " value=\"", 7820, "\"", 7828, 0);
            EndWriteAttribute();
            WriteLiteral(">Seleccione un cliente para ver espejo...</option>\r\n                </select>\r\n            </div>\r\n            <div class=\"position-relative\">\r\n                <i class=\"bi bi-search search-icon\"></i>\r\n                <input type=\"text\" id=\"txtBuscar\" class=\"form-control form-control-sm search-report\"\r\n                       placeholder=\"Buscar producto o familia...\" oninput=\"filtrar()\">\r\n            </div>\r\n            <div class=\"btn-group btn-group-sm\">\r\n                <button class=\"btn btn-outline-secondary\" onclick=\"ordenarPor(\'ventas\')\" title=\"Más Comprados\">\r\n                    <i class=\"bi bi-star-fill text-warning\"></i> Compras\r\n                </button>\r\n                <button class=\"btn btn-outline-secondary\" onclick=\"ordenarPor(\'nombre\')\" title=\"A-Z\">\r\n                    <i class=\"bi bi-sort-alpha-down\"></i>\r\n                </button>\r\n            </div>\r\n        </div>\r\n        <div class=\"d-flex gap-2\">\r\n            <button class=\"btn btn-outline-primary btn-sm px-2\" onclick=\"verBitacora()\"");
            WriteLiteral(">\r\n                <i class=\"bi bi-clock-history me-1\"></i>Bitácora\r\n            </button>\r\n            <button class=\"btn btn-success btn-sm px-3\" onclick=\"descargarExcelFinal()\">\r\n                <i class=\"bi bi-file-earmark-excel me-1\"></i>Excel\r\n            </button>\r\n            <button class=\"btn btn-dark btn-sm px-3\" onclick=\"imprimirFinal()\">\r\n                <i class=\"bi bi-printer me-1\"></i>Imprimir\r\n            </button>\r\n        </div>\r\n    </div>\r\n\r\n    <!-- REPORTE ESPEJO -->\r\n    <div class=\"report-container\">\r\n        \r\n        <table class=\"report-header\">\r\n            <tr>\r\n                <td class=\"report-logo\">\r\n                    <img src=\"/img/logo_empresa.png\" alt=\"ZALSAZO\">\r\n                </td>\r\n                <td class=\"report-title\">LISTA DE PRECIOS VIGENTE</td>\r\n                <td class=\"report-meta\">\r\n                    <div><b>FECHA:</b> <span>");
            Write(DateTime.Now.ToString("dd/MM/yyyy"));
            WriteLiteral("</span></div>\r\n                    <div><b>MONEDA:</b> <span>MXN - PESOS</span></div>\r\n                    <div><b>VIGENCIA:</b> <span>");
            Write(DateTime.Now.AddDays(7).ToString("dd 'DE' MMMM", new System.Globalization.CultureInfo("es-MX")).ToUpper());
            WriteLiteral("</span></div>\r\n                </td>\r\n            </tr>\r\n        </table>\r\n\r\n        <div class=\"banner-company\">");
            Write(nombreEmpresa);
            WriteLiteral("</div>\r\n\r\n        <div class=\"report-client\">\r\n            <div style=\"font-size:8pt; color:#888; text-transform:uppercase; font-weight:bold; margin-bottom:3px;\">Precios Especiales Para:</div>\r\n            <div class=\"client-name\" id=\"lblNombreCliente\">SELECCIONE UN CLIENTE</div>\r\n        </div>\r\n\r\n        <table class=\"price-grid\" id=\"tablaPrecios\">\r\n            <thead>\r\n                <tr>\r\n                    <th style=\"width:9%;\">ID</th>\r\n                    <th style=\"width:47%; text-align:left;\">Descripcion del Producto</th>\r\n                    <th style=\"width:15%;\">Familia</th>\r\n                    <th style=\"width:8%;\">Imp</th>\r\n                    <th style=\"width:14%; text-align:right;\">Precio S/Imp</th>\r\n                </tr>\r\n            </thead>\r\n            <tbody id=\"tbodyPrecios\">\r\n                <tr>\r\n                    <td colspan=\"5\" class=\"text-center py-5\">\r\n                        <i class=\"bi bi-person-check fs-1 text-muted opacity-25\"></i>\r\n                        <p class=\"mt-2 t");
            WriteLiteral("ext-muted\">Seleccione un cliente arriba para ver el espejo de su lista.</p>\r\n                    </td>\r\n                </tr>\r\n            </tbody>\r\n        </table>\r\n\r\n        <div id=\"emptyState\" class=\"text-center py-5 d-none\">\r\n            <i class=\"bi bi-search fs-1 text-muted opacity-25\"></i>\r\n            <p class=\"mt-3 text-muted\">No se encontraron productos.</p>\r\n        </div>\r\n\r\n        <div class=\"report-footer mt-4 pt-3 border-top\" id=\"repFooter\">\r\n            * Los precios NO incluyen impuestos (IVA/IEPS). El tipo de impuesto se indica en la columna &quot;Imp&quot;.<br>\r\n            Este documento es informativo y no representa una cotizacion formal.\r\n        </div>\r\n        <div class=\"mt-3 text-end d-none d-print-block\" style=\"font-size:7pt; color:#aaa;\">\r\n            Impreso desde Enlace Comercial Pro | ");
            Write(DateTime.Now.ToString("dd/MM/yyyy HH:mm"));
            WriteLiteral("\r\n        </div>\r\n    </div>\r\n\r\n    <!-- MODAL BITÁCORA -->\r\n    <div class=\"modal fade no-print\" id=\"modalBitacora\" tabindex=\"-1\" aria-hidden=\"true\">\r\n        <div class=\"modal-dialog modal-lg\">\r\n            <div class=\"modal-content shadow\">\r\n                <div class=\"modal-header bg-light\">\r\n                    <h5 class=\"modal-title\"><i class=\"bi bi-clock-history me-2\"></i>Historial de Descargas e Impresiones</h5>\r\n                    <button type=\"button\" class=\"btn-close\" data-bs-dismiss=\"modal\" aria-label=\"Close\"></button>\r\n                </div>\r\n                <div class=\"modal-body p-0\">\r\n                    <table class=\"table table-hover mb-0\" style=\"font-size: 0.85rem;\">\r\n                        <thead class=\"bg-light sticky-top\">\r\n                            <tr>\r\n                                <th class=\"ps-3\">Cliente</th>\r\n                                <th>Acción</th>\r\n                                <th>IP</th>\r\n                                <th>Usuario</th>\r\n                         ");
            WriteLiteral(@"       <th class=""pe-3"">Fecha y Hora</th>
                            </tr>
                        </thead>
                        <tbody id=""tbodyLogs"">
                            <tr><td colspan=""4"" class=""text-center py-5"">Cargando bitácora...</td></tr>
                        </tbody>
                    </table>
                </div>
                <div class=""modal-footer"">
                    <button type=""button"" class=""btn btn-secondary btn-sm"" data-bs-dismiss=""modal"">Cerrar</button>
                    <button type=""button"" class=""btn btn-primary btn-sm"" onclick=""verBitacora()"">Refrescar</button>
                </div>
            </div>
        </div>
    </div>
</div>

");
            DefineSection("Scripts", async() => {
                WriteLiteral(@"
    <script>
        let todosLosProductos = [];
        let clienteIdRef = null;
        let columnaCliente = 'General';

        function escHtml(v) {
            return String(v)
                .replace(/&/g, '&amp;')
                .replace(/</g, '&lt;')
                .replace(/>/g, '&gt;')
                .replace(/""/g, '&quot;')
                .replace(/'/g, '&#39;');
        }

        document.addEventListener('DOMContentLoaded', () => {
            cargarListaClientes().then(() => {
                cambiarCliente();
            });
        });

        async function cargarListaClientes() {
            try {
                const r = await fetch('/api/EnlaceComercialPro/clientes-lista-precios');
                const lista = await r.json();
                const sel = document.getElementById('selClienteId');
                lista.forEach(c => {
                    const opt = document.createElement('option');
                    opt.value = c.id;
                    opt.text  = c.nombre;
                    opt.dataset.tipo = c.tipoLista;
                    sel.appendChild(opt);
                });
            } catch (err) { console.error('Error al cargar clientes:', err); }
        }

        async function cambiarCliente() {
            const sel = document.getElementById('selClienteId');
            const opt = sel.options[sel.selectedIndex];
            clienteIdRef = sel.value;

        if (!clienteIdRef) {
            clienteIdRef = 0; // Default a público / sin cliente
            document.getElementById('lblNombreCliente').innerText = 'PÚBLICO EN GENERAL';
        } else {
            document.getElementById('lblNombreCliente').innerText = opt.text;
        }

        document.getElementById('tbodyPrecios').innerHTML = `<tr><td colspan=""5"" class=""text-center py-4""><div class=""spinner-border text-primary"" role=""status""></div></td></tr>`;
            
            try {
                const r = await fetch(`/api/EnlaceComercialPro/lista-precios-admin?clienteId=${clienteIdRef}`);
                const data = await r.json();
                todosLosProductos = data.productos || [];
                columnaCliente    = data.columnaCliente || 'General';

                // Ordenar por ventas por defecto (Solicitado)
                todosLosProductos.sort((a, b) => (b.Frecuencia || 0) - (a.Frecuencia || 0));
                
                filtrar();
            } catch (err) {
                document.getElementById('tbodyPrecios').innerHTML = `<tr><td colspan=""5"" class=""text-center py-5 text-danger"">Error al cargar datos.</td></tr>`;
            }
        }

        function filtrar() {
            const q = document.getElementById('txtBuscar').value.toLowerCase().trim();
            const filtrados = todosLosProductos.filter(p => {
                const matchQ = !q ||
                    (p.ProductKey  || '').toString().toLowerCase().includes(q) ||
                    (p.ProductName || '').toLowerCase().includes(q) ||
                    (p.Category1   || '').toLowerCase().includes(q);

                return matchQ;
            });

            renderizar(filtrados);
        }

        function ordenarPor(criterio) {
            if (criterio === 'nombre') {
                todosLosProductos.sort((a, b) => (a.ProductName || '').localeCompare(b.ProductName || ''));
            } else if (criterio === 'ventas') {
                todosLosProductos.sort((a, b) => (b.Frecuencia || 0) - (a.Frecuencia || 0));
            }
            filtrar();
        }

        async function logAccion(tipo) {
            if (!clienteIdRef) return;
            try {
                await fetch('/api/EnlaceComercialPro/registrar-accion-lista', {
                    method: 'POST',
                    headers: { 'Content-Type': 'application/json' },
                    body: JSON.stringify({ ClienteId: parseInt(clienteIdRef), Accion: tipo })
                });
            } catch (e) { console.error('Error log:', e); }
        }

        async function verBitacora() {
            const modal = new bootstrap.Modal(document.getElementById('modalBitacora'));
            modal.show();
            const tbody = document.getElementById('tbodyLogs');
            tbody.innerHTML = `<tr><td colspan=""4"" class=""text-center py-4""><div class=""spinner-border text-primary"" role=""status""></div></td></tr>`;
            try {
                const r = await fetch('/api/EnlaceComercialPro/logs-lista-precios');
                const logs = await r.json();
                tbody.innerHTML = logs.map(l => `
                    <tr>
                        <td class=""ps-3 fw-semibold"">${escHtml(l.Cliente || '—')}</td>
                        <td><span class=""badge-log ${l.Accion === 'EXCEL' ? 'log-badge-excel' : 'log-badge-print'}"">${escHtml(l.Accion)}</span></td>
                        <td style=""font-family: monospace; font-size: 0.75rem;"">${escHtml(l.IP || '—')}</td>
                        <td><i class=""bi bi-person me-1""></i>${escHtml(l.Usuario)}</td>
                        <td class=""pe-3 log-date"">${new Date(l.Fecha).toLocaleString('es-MX')}</td>
                    </tr>
                `).join('');
                if(!logs.length) tbody.innerHTML = `<tr><td colspan=""4"" class=""text-center py-5 text-muted"">No hay registros de actividad todavía.</td></tr>`;
            } catch (e) {
                tbody.innerHTML = `<tr><td colspan=""4"" class=""text-center text-danger"">Error al cargar registros.</td></tr>`;
            }
        }

        function imprimirFinal() {
            logAccion('IMPRIMIR');
            window.print();
        }

        function descargarExcelFinal() {
            logAccion('EXCEL');
            exportarExcel();
        }

        function renderizar(datos) {
            const tbody = document.getElementById('tbodyPrecios');
            const empty = document.getElementById('emptyState');

            if (!datos.length) {
                tbody.innerHTML = '';
                empty.classList.remove('d-none');
                return;
            }
            empty.classList.add('d-none');

            tbody.innerHTML = datos.map(p => {
                const id    = escHtml(p.ProductID); // ID Producto como primario
                const desc  = escHtml(p.ProductName);
                const fam   = escHtml(p.Category1 || '-');
                const imp   = escHtml(p.Impuestos || '-');
                
                const key = Object.keys(p).find(k => k.toUpperCase() === columnaCliente.toUpperCase());
                const precioNum = parseFloat(p[key]) || 0;
                const precio = precioNum.toLocaleString('es-MX', { minimumFractionDigits: 2 });
                
                const salePriceType = parseInt(p.SalePriceTypeID) || 0;
                let badgeHtml = '';
                if (salePriceType === 1) {
                    let tooltipText = ""Descuentos por volumen:\n"";
                    try {
                        const escalas = p.EscalasJson ? JSON.parse(p.EscalasJson) : [];
                        if(escalas && escalas.length > 0) {
                            escalas.forEach(esc => {
                                tooltipText += `- Desde ${esc.VolumeUntil} piezas: ${esc.SalePricePercent}% desc.\n`;
                            });
                        } else { tooltipText += ""Escalas no definidas""; }
                    } catch(e){}
                    badgeHtml = `<span class=""badge-mayoreo no-print"" title=""${escHtml(tooltipText)}"">🛍️ Mayoreo</span>`;
                }

                return `<tr>
                    <td class=""text-center fw-bold"" style=""color:#555;font-size:8.5pt;"">${id}</td>
                    <td style=""font-size:8.5pt;"">
                        <div class=""desc-prod"">
                            <span>${desc}</span>
                            ${badgeHtml}
                        </div>
                    </td>
                    <td class=""text-center"" style=""font-size:7.5pt;color:#666;"">${fam}</td>
                    <td class=""text-center"">
                        <span style=""font-size:7pt;background:#f5f5f5;border:1px solid #ddd;border-radius:3px;padding:1px 5px;"">${imp}</span>
                    </td>
                    <td class=""text-right money"">$ ${precio}</td>
                </tr>`;
            }).join('');
        }

        function exportarExcel() {
            if (!todosLosProductos.length) { alert('Seleccione un cliente primero.'); return; }
            const wb = XLSX.utils.book_new();
            const rows = [['ID', 'Descripcion', 'Familia', 'Impuestos', 'Precio Sin Impuesto', 'Modo']];
            
            // Usamos solo los filtrados que ves en pantalla
            const q = document.getElementById('txtBuscar').value.toLowerCase().trim();
            const visibles = todosLosProductos.filter(p => {
                 const matchQ = !q || (p.ProductName || '').toLowerCase().includes(q) || (p.Category1 || '').toLowerCase().includes(q);
                 const val = p[Object.keys(p).find(k => k.toUpperCase() === columnaCliente.toUpperCase())];
                 return matchQ && (parseFloat(val) || 0) > 0;
            });

            visibles.forEach(p => {
                const key = Object.keys(p).find(k => k.toUpperCase() === columnaCliente.toUpperCase());
                const modoPrecio = (parseInt(p.SalePriceTypeID) || 0) === 1 ? 'MAYOREO' : 'CLÁSICO';
                rows.push([
                    p.ProductID,
                    p.ProductName,
                    p.Category1 || '',
                    p.Impuestos || '',
                    parseFloat(p[key]) || 0,
                    modoPrecio
                ]);
            });

            const ws = XLSX.utils.aoa_to_sheet(rows);
            ws['!cols'] = [{ wch: 10 }, { wch: 50 }, { wch: 22 }, { wch: 12 }, { wch: 18 }, { wch: 15 }];
            XLSX.utils.book_append_sheet(wb, ws, 'Precios');
            const cliente = document.getElementById('lblNombreCliente').innerText.replace(/ /g, '_');
            XLSX.writeFile(wb, `Lista_Espejo_${cliente}.xlsx`);
        }
    </script>
");
            }
            );
        }
        #pragma warning restore 1998

        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.Extensions.Configuration.IConfiguration Configuration { get; private set; } = default!;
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
    }
}
#pragma warning restore 1591
