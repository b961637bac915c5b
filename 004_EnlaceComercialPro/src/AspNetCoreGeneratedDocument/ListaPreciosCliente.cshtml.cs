/*
 * Renders a customer price-list page inside the shared layout, but fetches no prices on the
 * server. The C# side settles two values first: a company name from configuration, which a
 * database read can replace, and the customer id from the signed-in user's ClienteId claim. The
 * markup then shows that name in the watermark and the banner, puts the id in a hidden field, and
 * starts the table with a spinner row. The embedded script reads the hidden id, loads the
 * customer's name and price rows from the pedidos API, and keeps the rows in memory for search,
 * sorting, printing and Excel export.
 */
#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_ListaPreciosCliente), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/ListaPreciosCliente.cshtml")]

namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Globalization;
    using System.Linq;
    using System.Threading.Tasks;
    using Dapper;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Razor;
    using Microsoft.AspNetCore.Mvc.Razor.Internal;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    using Microsoft.AspNetCore.Razor.Hosting;
    using Microsoft.Extensions.Configuration;

    [RazorCompiledItemMetadata("Identifier", "/Views/EnlaceComercialPro/ListaPreciosCliente.cshtml")]
    [System.Runtime.CompilerServices.CreateNewOnMetadataUpdate]
    internal sealed class Views_EnlaceComercialPro_ListaPreciosCliente : RazorPage<object>
    {
        /// <summary>
        /// Both locals are settled before any markup is written, because the Styles section, the
        /// banner and the hidden field all write them. The two sections are stored as delegates
        /// that run when the section is rendered, so they capture nombreEmpresa rather than copying
        /// it here.
        /// </summary>
        public override async Task ExecuteAsync()
        {
            Layout = "~/Views/Shared/_Layout.cshtml";
            ViewData["Title"] = "Lista de Precios";
            ViewData["MenuActivo"] = "ListaPrecios";
            // The name falls back in two steps. A configured "Norte Sur" becomes "NORTE SUR", and
            // a missing key gives "MI EMPRESA". An empty configured value stays empty, since ??
            // only replaces null, though the database read below can still overwrite it.
            string nombreEmpresa = Configuration["AppSettings:EmpresaNombre"]?.ToUpper() ?? "MI EMPRESA";
            // Any exception from decrypting, connecting or querying is swallowed, so the page
            // still renders with the name from the step above.
            try {
                // A missing connection string is passed on as an empty string. Dapper opens the
                // closed connection itself for the query, and the using block disposes it.
                using (var conn = new Microsoft.Data.SqlClient.SqlConnection(EnlaceComercialPro.Services.SecureConfigService.Decrypt(Configuration.GetConnectionString("ConexionZALSAZO") ?? ""))) {
                    // QueryFirstOrDefault returns null when no row has IsOwned = 1, and the next
                    // line treats that like a blank name.
                    var nomDB = conn.QueryFirstOrDefault<string>("SELECT TOP 1 OfficialName FROM orgBusinessEntity WITH(NOLOCK) WHERE IsOwned = 1");
                    // Only a non-blank database name overrides the configured one, and it is
                    // upper-cased the same way so both sources look alike in the watermark.
                    if (!string.IsNullOrWhiteSpace(nomDB)) nombreEmpresa = nomDB.ToUpper();
                }
            } catch { }

            // Zero means no linked customer. The script checks for that value and shows a message
            // instead of calling the price API.
            int clienteIdSesion = 0;
            if (User.Identity != null && User.Identity.IsAuthenticated) {
                // Takes the first claim whose type is exactly "ClienteId", or null when there is
                // none.
                var claimId = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                // The return value can be ignored because TryParse sets the out value to 0 on
                // failure. A claim of "125" yields 125, while null or "abc" leaves 0.
                int.TryParse(claimId, out clienteIdSesion);
            }

            WriteLiteral("\r\n");
            WriteLiteral("\r\n");
            // The watermark text is assembled by writing the company name between two literal
            // halves of the CSS content string. "NORTE SUR" yields the content "NORTE SUR -
            // OFICIAL".
            DefineSection("Styles", async () => {
                // The watermark pseudo-element sits at z-index 0 with pointer-events none, and
                // each report block is lifted to z-index 1 so text and clicks land on the report
                // rather than the watermark. In the print media block, the toolbar, sidebar,
                // header and every .no-print element are hidden, and the fonts shrink.
                WriteLiteral("""

    <style>
        .report-container {
            background-color: #fff;
            padding: 25px;
            border-radius: 4px;
            box-shadow: 0 0 15px rgba(0,0,0,0.07);
            position: relative;
            overflow: hidden;
        }
        .report-container::before {
            content: "
""");
                // Write HTML-encodes the name before it lands inside the quoted CSS content value.
                Write(nombreEmpresa);
                WriteLiteral("""
 - OFICIAL";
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
        .price-grid td { padding: 6px 7px; border: 1px solid #ddd; font-size: 9pt; }
        .price-grid tr:nth-child(even) { background-color: #fafafa; }
        .price-grid tr:hover { background-color: #f0f5ff; }

        .text-center { text-align: center !important; }
        .text-right  { text-align: right  !important; }
        .fw-bold     { font-weight: bold   !important; }
        .money { font-family: 'Courier New', Courier, monospace; font-weight: bold; font-size: 10.5pt; }

        .no-print-zone { margin-bottom: 18px; background: #e9ecef; padding: 12px 18px; border-radius: 8px; }
        .search-report { max-width: 280px; border-radius: 20px; padding-left: 35px; font-size: 9pt; }
        .search-icon { position: absolute; left: 12px; top: 50%; transform: translateY(-50%); color: #6c757d; }

        @media print {
            .sidebar, .header-bar, .no-print-zone, .no-print { display: none !important; }
            body { background: white !important; margin: 0; padding: 0; }
            .main-content { padding: 0 !important; width: 100% !important; margin: 0 !important; }
            .report-container { box-shadow: none !important; padding: 5px 0 !important; }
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

""");
            });
            // The script reads this field with parseInt and falls back to 0 on NaN, so the
            // server-side 0 and an unparsable value are handled the same way.
            WriteLiteral("\r\n<input type=\"hidden\" id=\"hdnClienteId\" value=\"");
            Write(clienteIdSesion);
            // The toolbar buttons call functions defined in the Scripts section, and the search
            // box refilters on every input event. The spreadsheet library loaded here supplies the
            // XLSX object used by the export. The spinner row in the tbody stays until the script
            // replaces it.
            WriteLiteral("""
">
<script src="https://cdnjs.cloudflare.com/ajax/libs/xlsx/0.18.5/xlsx.full.min.js"></script>

<div class="container-fluid px-0">

    <!-- Toolbar (no print) -->
    <div class="no-print-zone no-print d-flex justify-content-between align-items-center">
        <div class="d-flex align-items-center gap-2">
            <div class="position-relative">
                <i class="bi bi-search search-icon"></i>
                <input type="text" id="txtBuscarPrecio" class="form-control search-report"
                       placeholder="Buscar producto o familia..." oninput="filtrarPrecios()">
            </div>
            <div class="btn-group">
                <button class="btn btn-outline-secondary btn-sm" onclick="ordenarPor('frecuencia')" title="Mas comprados">
                    <i class="bi bi-star-fill text-warning me-1"></i>Frecuentes
                </button>
                <button class="btn btn-outline-secondary btn-sm" onclick="ordenarPor('nombre')" title="Ordenar A-Z">
                    <i class="bi bi-sort-alpha-down me-1"></i>A-Z
                </button>
            </div>
        </div>
        <div class="d-flex gap-2">
            <button class="btn btn-success btn-sm px-3" onclick="descargarExcelFinal()">
                <i class="bi bi-file-earmark-excel me-1"></i>Excel
            </button>
            <button class="btn btn-dark btn-sm px-3" onclick="imprimirFinal()">
                <i class="bi bi-printer me-1"></i>Imprimir
            </button>
            <button class="btn btn-outline-secondary btn-sm" onclick="cargarDatos()" title="Recargar">
                <i class="bi bi-arrow-clockwise"></i>
            </button>
        </div>
    </div>

    <!-- Report -->
    <div class="report-container">

        <table class="report-header">
            <tr>
                <td class="report-logo">
                    <img src="/img/logo_empresa.png" alt="ZALSAZO" onerror="this.style.display='none'">
                </td>
                <td class="report-title">LISTA DE PRECIOS VIGENTE</td>
                <td class="report-meta">
                    <div><b>FECHA:</b> <span>
""");
            // The date comes from the server's local clock when the page is rendered, as a
            // two-digit day and month and a four-digit year.
            Write(DateTime.Now.ToString("dd/MM/yyyy"));
            WriteLiteral("""
</span></div>
                    <div><b>MONEDA:</b> <span>MXN - PESOS</span></div>
                    <div><b>VIGENCIA:</b> <span>
""");
            // Validity is seven days after render time, formatted as the day number, the literal
            // DE and the full es-MX month name, then upper-cased. No year is shown.
            Write(DateTime.Now.AddDays(7).ToString("dd 'DE' MMMM", new CultureInfo("es-MX")).ToUpper());
            WriteLiteral("""
</span></div>
                </td>
            </tr>
        </table>

        <div class="banner-company">
            <h2>
""");
            // This is the same encoded name that the watermark uses, so the banner and the
            // watermark show identical text.
            Write(nombreEmpresa);
            // The six header columns must stay in step with colspan="6" in the status rows the
            // script writes. The Comp column is marked no-print, so printed copies hide it. The
            // name label starts as "Cargando..." until the name request answers.
            WriteLiteral("""
</h2>
            <h6>LISTA AUTORIZADA</h6>
        </div>

        <div class="report-client">
            <div style="font-size:8pt; color:#888; text-transform:uppercase; font-weight:bold; margin-bottom:3px;">Precios Especiales Para:</div>
            <div class="client-name" id="lblNombreCliente">Cargando...</div>
        </div>

        <table class="price-grid" id="tablaPrecios">
            <thead>
                <tr>
                    <th style="width:9%;">ID</th>
                    <th style="width:47%; text-align:left;">Descripcion del Producto</th>
                    <th style="width:15%;">Familia</th>
                    <th style="width:7%;" class="no-print">Comp</th>
                    <th style="width:8%;">Imp</th>
                    <th style="width:14%; text-align:right;">Precio S/Imp</th>
                </tr>
            </thead>
            <tbody id="tbodyPrecios">
                <tr>
                    <td colspan="6" class="text-center py-5">
                        <div class="spinner-border text-primary" role="status"></div>
                        <p class="mt-2 text-muted">Generando reporte...</p>
                    </td>
                </tr>
            </tbody>
        </table>

        <div id="emptyState" class="text-center py-5 d-none">
            <i class="bi bi-search fs-1 text-muted opacity-25"></i>
            <p class="mt-3 text-muted">No se encontraron productos.</p>
        </div>

        <div class="report-footer mt-4 pt-3 border-top no-print" style="font-size:8pt; color:#999; text-align:center;">
            * Los precios NO incluyen impuestos (IVA/IEPS). El tipo de impuesto se indica en la columna &quot;Imp&quot;.<br>
            Este documento es informativo y no representa una cotizacion formal.
        </div>
        <div class="mt-3 text-end d-none d-print-block" style="font-size:7pt; color:#aaa;">
            Impreso desde Enlace Comercial Pro | 
""");
            // The timestamp is fixed at render time, not at print time, and it appears only on
            // paper because its div is d-none with d-print-block.
            Write(DateTime.Now.ToString("dd/MM/yyyy HH:mm"));
            WriteLiteral("\r\n        </div>\r\n    </div>\r\n</div>\r\n\r\n");
            // On load, a zero clienteId replaces the table with a message and stops. Otherwise the
            // name request falls back to 'CLIENTE' on error, and cargarDatos stores the fetched
            // rows in listaOriginal before rendering them. filtrarPrecios matches a lower-cased
            // substring against code, description and family, so an empty query shows every row.
            // ordenarPor sorts listaOriginal in place and then reapplies the current filter, which
            // keeps the search text in effect.
            DefineSection("Scripts", async () => {
                // Field reads try the PascalCase name and then the camelCase one, and every shown
                // value passes through escHtml. A price of 1234.5 renders as "$ 1,234.50". When
                // SalePriceTypeID is 1, the row gets a Mayoreo badge whose tooltip lists each
                // volume tier from EscalasJson, whether that arrives as a JSON string or as an
                // array. A parse error leaves only the tooltip heading. The Excel export writes
                // the whole listaOriginal in its current order, ignoring the search filter. It
                // keeps prices as numbers and names the file from the label, so "TIENDA CENTRO"
                // gives Lista_Precios_TIENDA_CENTRO.xlsx. logAccion is not awaited, so printing
                // and exporting start at once and ignore logging errors.
                WriteLiteral("""

    <script>
        const clienteId = parseInt(document.getElementById('hdnClienteId').value) || 0;
        let listaOriginal = [];

        document.addEventListener('DOMContentLoaded', () => {
            if (!clienteId) {
                document.getElementById('tbodyPrecios').innerHTML =
                    `<tr><td colspan="6" class="text-center text-danger py-5">Sesion no vinculada a un cliente.</td></tr>`;
                return;
            }
            fetch(`/api/pedidos/cliente-nombre/${clienteId}`)
                .then(r => r.json())
                .then(d => { document.getElementById('lblNombreCliente').innerText = d.nombre; })
                .catch(() => { document.getElementById('lblNombreCliente').innerText = 'CLIENTE'; });
            cargarDatos();
        });

        async function cargarDatos() {
            document.getElementById('tbodyPrecios').innerHTML =
                `<tr><td colspan="6" class="text-center py-4"><div class="spinner-border text-primary" role="status"></div></td></tr>`;
            try {
                const res = await fetch(`/api/pedidos/lista-precios-frecuentes/${clienteId}`);
                listaOriginal = await res.json();
                renderizar(listaOriginal);
            } catch {
                document.getElementById('tbodyPrecios').innerHTML =
                    `<tr><td colspan="6" class="text-center py-5 text-danger">Error al cargar datos.</td></tr>`;
            }
        }

        function filtrarPrecios() {
            const q = document.getElementById('txtBuscarPrecio').value.toLowerCase().trim();
            renderizar(listaOriginal.filter(p =>
                (p.Codigo || p.codigo || '').toString().toLowerCase().includes(q) ||
                (p.Descripcion || p.descripcion || '').toLowerCase().includes(q) ||
                (p.Familia || p.familia || '').toLowerCase().includes(q)
            ));
        }

        function ordenarPor(criterio) {
            if (criterio === 'frecuencia')
                listaOriginal.sort((a, b) => (b.Frecuencia || 0) - (a.Frecuencia || 0));
            else
                listaOriginal.sort((a, b) => (a.Descripcion || '').localeCompare(b.Descripcion || ''));
            filtrarPrecios();
        }

        async function logAccion(tipo) {
            try {
                await fetch('/api/EnlaceComercialPro/registrar-accion-lista', {
                    method: 'POST',
                    headers: { 'Content-Type': 'application/json' },
                    body: JSON.stringify({ Accion: tipo }) // El controller saca el ID del claim
                });
            } catch (e) { }
        }

        function imprimirFinal() {
            logAccion('IMPRIMIR');
            window.print();
        }

        function descargarExcelFinal() {
            logAccion('EXCEL');
            exportarExcel();
        }

        function escHtml(v) {
            return String(v).replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c]));
        }

        function renderizar(datos) {
            const tbody = document.getElementById('tbodyPrecios');
            const empty = document.getElementById('emptyState');
            const table = document.getElementById('tablaPrecios');

            if (!datos.length) {
                tbody.innerHTML = '';
                empty.classList.remove('d-none');
                table.classList.add('d-none');
                return;
            }
            empty.classList.add('d-none');
            table.classList.remove('d-none');

            tbody.innerHTML = datos.map(p => {
                const id    = escHtml(p.Codigo || p.codigo);
                const desc  = escHtml(p.Descripcion || p.descripcion);
                const fam   = escHtml(p.Familia || p.familia || '-');
                const freq  = escHtml(p.Frecuencia || p.frecuencia || 0);
                const imp   = escHtml(p.Impuestos || p.impuestos || '-');
                const price = (p.PrecioSinImpuesto || p.precioSinImpuesto || 0)
                                .toLocaleString('es-MX', { minimumFractionDigits: 2 });
                                
                const salePriceType = parseInt(p.SalePriceTypeID || p.salePriceTypeID) || 0;
                let badgeHtml = '';
                if (salePriceType === 1) {
                    let tooltipText = "Descuentos por volumen:\n";
                    try {
                        const escs = p.EscalasJson || p.escalasJson;
                        const escalas = escs ? (typeof escs === 'string' ? JSON.parse(escs) : escs) : [];
                        if(escalas && escalas.length > 0) {
                            escalas.forEach(esc => {
                                tooltipText += `- Desde ${esc.VolumeUntil || esc.volumeUntil} piezas: ${esc.SalePricePercent || esc.salePricePercent}% desc.\n`;
                            });
                        } else { tooltipText += "Escalas no definidas"; }
                    } catch(e){}
                    badgeHtml = `<span class="badge-mayoreo no-print" title="${escHtml(tooltipText)}">🛍️ Mayoreo</span>`;
                }

                return `<tr>
                    <td class="text-center fw-bold" style="color:#555;font-size:8.5pt;">${id}</td>
                    <td style="font-size:8.5pt;">
                        <div class="desc-prod">
                            <span>${desc}</span>
                            ${badgeHtml}
                        </div>
                    </td>
                    <td class="text-center" style="font-size:7.5pt;color:#666;">${fam}</td>
                    <td class="text-center no-print" style="font-size:8pt;color:#888;">${freq}</td>
                    <td class="text-center">
                        <span style="font-size:7pt;background:#f5f5f5;border:1px solid #ddd;border-radius:3px;padding:1px 5px;">${imp}</span>
                    </td>
                    <td class="text-right money">$ ${price}</td>
                </tr>`;
            }).join('');
        }

        function exportarExcel() {
            if (!listaOriginal.length) { alert('No hay datos para exportar.'); return; }
            const wb = XLSX.utils.book_new();
            const rows = [['ID', 'Descripcion', 'Familia', 'Impuestos', 'Precio Sin Impuesto', 'Modo']];
            listaOriginal.forEach(p => {
                const modoPrecio = (parseInt(p.SalePriceTypeID || p.salePriceTypeID) || 0) === 1 ? 'MAYOREO' : 'CLÁSICO';
                rows.push([
                    p.Codigo || p.codigo,
                    p.Descripcion || p.descripcion,
                    p.Familia || p.familia || '',
                    p.Impuestos || p.impuestos || '',
                    p.PrecioSinImpuesto || p.precioSinImpuesto || 0,
                    modoPrecio
                ]);
            });
            const ws = XLSX.utils.aoa_to_sheet(rows);
            ws['!cols'] = [{ wch: 10 }, { wch: 50 }, { wch: 22 }, { wch: 12 }, { wch: 18 }, { wch: 15 }];
            XLSX.utils.book_append_sheet(wb, ws, 'Precios');
            const cliente = document.getElementById('lblNombreCliente').innerText.replace(/ /g, '_');
            XLSX.writeFile(wb, `Lista_Precios_${cliente}.xlsx`);
        }
    </script>

""");
            });
        }

        /// <summary>
        /// The page uses Configuration twice, for the company name and for the connection string
        /// passed to the decrypt call.
        /// </summary>
        [RazorInject]
        public IConfiguration Configuration { get; private set; }

        [RazorInject]
        public IModelExpressionProvider ModelExpressionProvider { get; private set; }

        [RazorInject]
        public IUrlHelper Url { get; private set; }

        [RazorInject]
        public IViewComponentHelper Component { get; private set; }

        [RazorInject]
        public IJsonHelper Json { get; private set; }

        [RazorInject]
        public IHtmlHelper<object> Html { get; private set; }
    }
}
