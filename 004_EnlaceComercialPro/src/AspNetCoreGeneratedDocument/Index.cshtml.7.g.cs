#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_Almacen_Index), @"mvc.1.0.view", @"/Views/Almacen/Index.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line default
    using global::System;
    using System.Threading.Tasks;
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Razor;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;
#nullable restore
#line 1 "Views\_ViewImports.cshtml"
using EnlaceComercialPro.Models;

#line default
#line hidden
#nullable disable
#nullable restore
#line 2 "Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Almacen/Index.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable restore
    internal sealed class Views_Almacen_Index : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    #nullable disable
    {
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line 1 "Views\Almacen\Index.cshtml"
  
    Layout = "~/Views/Shared/_Layout.cshtml";
    ViewData["Title"] = "Existencias / Inventario";
    ViewData["MenuActivo"] = "Almacenes";
    ViewData["Subtitle"] = "Control de existencias multi-bodega y traspasos entre sucursales.";

#line default
#line hidden
#nullable disable

            WriteLiteral("\n");
            DefineSection("Styles", async() => {
                WriteLiteral(@"
    <style>
        .glass-card {
            background: white; border-radius: 10px;
            border: 1px solid #e2e8f0;
            box-shadow: 0 2px 8px rgba(0,0,0,0.03);
        }
        .kpi-icon {
            width: 36px; height: 36px; border-radius: 8px;
            display: flex; align-items: center; justify-content: center; font-size: 1.1rem;
        }
        .tabla-grid { font-size: 0.78rem; border-collapse: collapse; }
        .tabla-grid thead th {
            position: sticky; top: 0; z-index: 10;
            background: #2c3e50 !important; color: #fff !important;
            font-size: 0.72rem; font-weight: 700; text-transform: uppercase;
            letter-spacing: 0.3px; padding: 6px 8px !important;
            border-bottom: 2px solid #1a252f; white-space: nowrap;
        }
        .tabla-grid tbody td {
            padding: 4px 8px !important; border-bottom: 1px solid #e9ecef;
            white-space: nowrap; overflow: hidden; text-overflow: ellipsis;
            max-width: 300px; ver");
                WriteLiteral(@"tical-align: middle; font-size: 0.78rem;
        }
        .tabla-grid tbody tr { cursor: default; transition: background 0.1s; }
        .tabla-grid tbody tr:nth-child(even) { background: #f8f9fa; }
        .tabla-grid tbody tr:hover { background: #dbeafe !important; }
        .tab-btn {
            border: none; background: none; padding: 6px 14px;
            font-weight: 600; font-size: 0.78rem;
            color: #64748b; border-bottom: 3px solid transparent; transition: all 0.3s;
        }
        .tab-btn.active { color: #0d6efd; border-bottom-color: #0d6efd; }
        .search-box { position: relative; }
        .search-box i { position: absolute; left: 10px; top: 50%; transform: translateY(-50%); color: #64748b; font-size: 0.8rem; }
        .search-box input { padding-left: 30px; border-radius: 8px; border: 1px solid #e2e8f0; font-size: 0.78rem; }
        #scrollAlmacen { max-height: calc(100vh - 260px); overflow-y: auto; scrollbar-width: thin; }
    </style>
");
                return;
            }
            );
            WriteLiteral("\n");
            DefineSection("HeaderActions", async() => {
                WriteLiteral(@"
    <div class=""d-flex gap-2 align-items-center"">
        <div id=""triggerBadge"" class=""d-none"">
            <span id=""triggerStatus"" class=""badge rounded-pill px-3 py-1 d-flex align-items-center gap-1"" style=""font-size: 0.72rem; cursor: pointer;"" onclick=""toggleTrigger()"">
                <i class=""bi bi-shield-lock""></i>
                <span id=""triggerText"">Cargando...</span>
            </span>
        </div>
        <button class=""btn btn-primary btn-sm fw-bold shadow-sm d-flex align-items-center gap-1 rounded-2"" onclick=""abrirmModalTraspaso()"">
            <i class=""bi bi-arrow-left-right""></i> Nuevo Traspaso
        </button>
        <button class=""btn btn-outline-light btn-sm rounded-2 border border-light border-opacity-25"" onclick=""cargarDatos()"">
            <i class=""bi bi-arrow-clockwise""></i>
        </button>
    </div>
");
                return;
            }
            );
            WriteLiteral(@"
<div class=""container-fluid py-1 px-3"">

<!-- KPIs compactos -->
<div class=""row g-2 mb-2"">
    <div class=""col-md-4"">
        <div class=""glass-card p-2 d-flex align-items-center gap-2"">
            <div class=""kpi-icon bg-primary bg-opacity-10 text-primary""><i class=""bi bi-box-seam""></i></div>
            <div>
                <div class=""text-muted fw-bold text-uppercase"" style=""font-size:0.65rem;"">Total Productos</div>
                <div class=""h5 fw-800 mb-0"" id=""totalProductos"">--</div>
            </div>
        </div>
    </div>
    <div class=""col-md-4"">
        <div class=""glass-card p-2 d-flex align-items-center gap-2"">
            <div class=""kpi-icon bg-success bg-opacity-10 text-success""><i class=""bi bi-building-check""></i></div>
            <div>
                <div class=""text-muted fw-bold text-uppercase"" style=""font-size:0.65rem;"">Bodegas Activas</div>
                <div class=""h5 fw-800 mb-0"" id=""totalBodegas"">--</div>
            </div>
        </div>
    </div>
    <div class=""col-m");
            WriteLiteral(@"d-4"">
        <div class=""glass-card p-2 d-flex align-items-center gap-2"">
            <div class=""kpi-icon bg-warning bg-opacity-10 text-warning""><i class=""bi bi-exclamation-triangle""></i></div>
            <div>
                <div class=""text-muted fw-bold text-uppercase"" style=""font-size:0.65rem;"">Items Stock Bajo</div>
                <div class=""h5 fw-800 mb-0"" id=""stockBajo"">--</div>
            </div>
        </div>
    </div>
</div>

<div class=""glass-card"">
    <div class=""px-3 py-2 border-bottom d-flex justify-content-between align-items-center flex-wrap gap-2"">
        <div class=""d-flex gap-1"">
            <button class=""tab-btn active"" id=""tabExistencia"" onclick=""switchView('existencia')"">Distribución de Existencias</button>
            <button class=""tab-btn"" id=""tabMovimientos"" onclick=""switchView('movimientos')"">Traspasos y Movimientos</button>
            <button class=""tab-btn"" id=""tabConteo"" onclick=""switchView('conteo')"">Toma de Inventario (En Vivo)</button>
        </div>
        <div c");
            WriteLiteral(@"lass=""search-box"">
            <i class=""bi bi-search""></i>
            <input type=""text"" class=""form-control form-control-sm"" id=""buscadorAlmacen"" placeholder=""Buscar producto o código..."" onkeyup=""filtrarTabla()"">
        </div>
    </div>
    <div id=""view-existencia"">
        <div class=""table-responsive"" id=""scrollAlmacen"">
            <table class=""table table-sm table-hover align-middle mb-0 tabla-grid"" id=""tablaAlmacen"">
                <thead id=""headerAlmacen""></thead>
                <tbody id=""bodyAlmacen"">
                    <tr><td colspan=""10"" class=""text-center py-4 text-muted"">Cargando datos...</td></tr>
                </tbody>
            </table>
        </div>
    </div>

    <div id=""view-movimientos"" style=""display: none;"" class=""p-2"">
        <div class=""d-flex justify-content-between mb-2 align-items-center"">
            <span class=""fw-bold text-muted"" style=""font-size:0.78rem;""><i class=""bi bi-arrow-left-right me-1""></i>MOVIMIENTOS DE ALMACÉN</span>
            <button class=""btn ");
            WriteLiteral(@"btn-sm btn-outline-secondary py-0 px-2"" style=""font-size:0.72rem;"" onclick=""cargarTraspasos()""><i class=""bi bi-arrow-clockwise""></i> Actualizar</button>
        </div>
        <div id=""bodyMovimientos"" style=""max-height: calc(100vh - 300px); overflow-y: auto; scrollbar-width: thin;""></div>
    </div>

    <div id=""view-conteo"" style=""display: none;"" class=""p-2"">
        <!-- Conteo en Vivo -->
        <div id=""conteoLiveSection"" style=""display:none;"">
            <div class=""d-flex justify-content-between mb-2 align-items-center"">
                <span class=""fw-bold text-primary"" style=""font-size:0.78rem;""><i class=""bi bi-broadcast me-1""></i>CONTEO ACTUAL (EN VIVO)</span>
                <div class=""d-flex gap-1"">
                    <button class=""btn btn-sm btn-outline-primary py-0 px-2"" style=""font-size:0.72rem;"" onclick=""cargarInventarioActual()""><i class=""bi bi-arrow-clockwise""></i> Refrescar</button>
                    <button class=""btn btn-sm btn-success fw-bold py-0 px-2"" style=""font-size:0.72rem;""");
            WriteLiteral(@" id=""btnAplicarInv"" onclick=""aplicarInventario()""><i class=""bi bi-check-circle""></i> Procesar</button>
                </div>
            </div>
            <div class=""table-responsive"">
                <table class=""table table-sm mb-0 tabla-grid"">
                    <thead><tr><th>CÓDIGO</th><th>DESCRIPCIÓN</th><th class=""text-center"">CANTIDAD</th></tr></thead>
                    <tbody id=""bodyConteo""></tbody>
                </table>
            </div>
        </div>

        <!-- Historial -->
        <div id=""historialSection"" class=""mt-2"">
            <div class=""d-flex justify-content-between mb-2 align-items-center"">
                <span class=""fw-bold text-muted"" style=""font-size:0.78rem;""><i class=""bi bi-clock-history me-1""></i>HISTORIAL DE TOMAS DE INVENTARIO</span>
                <button class=""btn btn-sm btn-outline-secondary py-0 px-2"" style=""font-size:0.72rem;"" onclick=""cargarHistorialInventario()""><i class=""bi bi-arrow-clockwise""></i> Actualizar</button>
            </div>
            <d");
            WriteLiteral(@"iv id=""historialBody"" style=""max-height: calc(100vh - 300px); overflow-y: auto; scrollbar-width: thin;""></div>
        </div>
    </div>
</div>
</div> <!-- /container-fluid -->

<button class=""btn btn-warning btn-sm d-flex align-items-center gap-1 rounded-2 position-fixed"" id=""btnEscaner"" onclick=""abrirEscaner()"" style=""display: none !important; bottom: 60px; right: 20px; z-index: 1000;"">
    <i class=""bi bi-upc-scan""></i> Escáner
</button>

<!-- Modal Escáner Inventario -->
<div class=""modal fade"" id=""modalEscaner"" tabindex=""-1"">
    <div class=""modal-dialog modal-lg modal-dialog-centered"">
        <div class=""modal-content border-0 shadow-lg"" style=""border-radius: 16px;"">
            <div class=""modal-header bg-dark text-white border-0"" style=""border-radius: 16px 16px 0 0;"">
                <h5 class=""modal-title fw-bold""><i class=""bi bi-upc-scan me-2""></i> Toma de Inventario (Escáner)</h5>
                <button type=""button"" class=""btn-close btn-close-white"" data-bs-dismiss=""modal""></button>
            ");
            WriteLiteral(@"</div>
            <div class=""modal-body p-4 bg-light"">
                <div class=""text-center mb-4"">
                    <p class=""text-muted small"">Asegúrate de tener el cursor en el recuadro abajo antes de escanear.</p>
                    <div class=""mb-4"">
                    <label class=""form-label text-muted small fw-bold text-uppercase"">Escanea el código del producto:</label>
                    <input type=""text"" id=""escanerInput"" class=""form-control form-control-lg text-center fw-bold text-primary shadow-sm"" placeholder=""Esperando código de barras..."" style=""font-size: 1.5rem; letter-spacing: 2px;"" autocomplete=""off"">
                </div>
                
                <div class=""card border-0 shadow-sm rounded-4"">
                    <div class=""card-body p-0"">
                        <table class=""table table-hover mb-0"">
                            <thead class=""table-light"">
                                <tr>
                                    <th>Código / EAN</th>
                   ");
            WriteLiteral(@"                 <th class=""text-center"" style=""width: 150px;"">Cantidad</th>
                                    <th style=""width: 50px;""></th>
                                </tr>
                            </thead>
                            <tbody id=""tablaEscaner"">
                                <tr><td colspan=""3"" class=""text-center text-muted py-4"">No hay artículos escaneados.</td></tr>
                            </tbody>
                        </table>
                    </div>
                </div>
            </div>
            <div class=""modal-footer border-0 bg-light rounded-bottom-4"">
                <button type=""button"" class=""btn btn-secondary rounded-pill px-4"" data-bs-dismiss=""modal"">Cerrar</button>
                <button type=""button"" class=""btn btn-success rounded-pill px-4 fw-bold"" onclick=""guardarConteoInventario()"">
                    <i class=""bi bi-cloud-upload""></i> Guardar Conteo
                </button>
            </div>
        </div>
    </div>
</div>

<!-- Modal Tras");
            WriteLiteral(@"paso -->
<div class=""modal fade"" id=""modalTraspaso"" tabindex=""-1"">
    <div class=""modal-dialog modal-lg modal-dialog-centered"">
        <div class=""modal-content border-0 shadow-lg"" style=""border-radius: 20px;"">
            <div class=""modal-header border-0 bg-light rounded-top-4"">
                <h5 class=""modal-title fw-bold""><i class=""bi bi-arrow-left-right me-2""></i>Generar Traspaso</h5>
                <button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button>
            </div>
            <div class=""modal-body p-4"">
                <div class=""row g-3 mb-4"">
                    <div class=""col-md-6"">
                        <label class=""form-label fw-bold"">Sucursal Origen</label>
                        <select class=""form-select border-0 bg-light"" id=""traspasoOrigen""></select>
                    </div>
                    <div class=""col-md-6"">
                        <label class=""form-label fw-bold"">Sucursal Destino</label>
                        <select class=""form-select borde");
            WriteLiteral(@"r-0 bg-light"" id=""traspasoDestino""></select>
                    </div>
                </div>

                <div class=""mb-4 position-relative"">
                    <label class=""form-label fw-bold"">Agregar Producto</label>
                    <div class=""input-group"">
                        <span class=""input-group-text bg-white border-end-0""><i class=""bi bi-search""></i></span>
                        <input type=""text"" class=""form-control border-start-0"" id=""inputBuscarProdTraspaso"" placeholder=""Buscar por nombre o código..."">
                    </div>
                    <div id=""resBusquedaTraspaso"" class=""list-group mt-2 shadow-sm d-none"" style=""position: absolute; width: 100%; z-index: 1050; max-height: 200px; overflow-y: auto;""></div>
                </div>

                <div class=""table-responsive bg-white rounded-3 border"" style=""max-height: 300px;"">
                    <table class=""table mb-0"">
                        <thead class=""table-light"">
                            <tr>
          ");
            WriteLiteral(@"                      <th>Producto</th>
                                <th class=""text-center"" style=""width: 120px;"">Cantidad</th>
                                <th style=""width: 40px;""></th>
                            </tr>
                        </thead>
                        <tbody id=""listaItemsTraspaso""></tbody>
                    </table>
                </div>
            </div>
            <div class=""modal-footer border-0"">
                <button type=""button"" class=""btn btn-light rounded-pill"" data-bs-dismiss=""modal"">Cerrar</button>
                <button type=""button"" class=""btn btn-primary rounded-pill px-4"" onclick=""guardarTraspaso()"">Generar Solicitud</button>
            </div>
        </div>
    </div>
</div>

");
            DefineSection("Scripts", async() => {
                WriteLiteral(@"
    <script>
        let allData = [];
        let bodegas = [];
        let itemsTraspaso = [];
        const escHtml = (v) => String(v ?? '').replace(/[&<>""']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '""': '&quot;', '\'': '&#39;' }[c]));

        // Opción C Híbrido: claim del backend como default + selector frontend como override
        const sucursalIdDefault = ");
#nullable restore
#line 363 "Views\Almacen\Index.cshtml"
                             Write(ViewData["SucursalIdDefault"] ?? "1");

#line default
#line hidden
#nullable disable
                WriteLiteral(@";
        const getSucursalActual = () => {
            const sel = document.getElementById('sucursalSelector');
            return (sel && sel.value > 0) ? sel.value : sucursalIdDefault;
        };

        async function cargarDatos() {
            try {
                const [resAlmacenes, resStock] = await Promise.all([
                    fetch('/Almacen/api/lista'),
                    fetch('/Almacen/api/inventario')
                ]);

                if (!resAlmacenes.ok || !resStock.ok) throw new Error(""Error en la conexión con el servidor."");

                bodegas = await resAlmacenes.json();
                allData = await resStock.json();
                const sucs = bodegas; // Reutiliza bodegas (era fetch duplicado, ahora unificado)

                // Llenar selects
                const combos = ['traspasoOrigen', 'traspasoDestino'];
                combos.forEach(id => {
                    const el = document.getElementById(id);
                    el.innerHTML = '<option value="""">Selec");
                WriteLiteral(@"cione...</option>';
                    sucs.forEach(s => el.innerHTML += `<option value=""${escHtml(s.id)}"">${escHtml(s.nombre)}</option>`);
                });

                renderHeader();
                renderTable();
                actualizarKPIs();
            } catch (error) {
                console.error(error);
                document.getElementById('bodyAlmacen').innerHTML = `<tr><td colspan=""10"" class=""text-danger text-center p-5"">Error: ${escHtml(error.message)}</td></tr>`;
            }
        }

        function renderHeader() {
            let html = `<tr><th>Código</th><th>Producto</th><th>Precio Lista</th>`;
            bodegas.forEach(b => { html += `<th class=""text-center"">${escHtml(b.nombre)}</th>`; });
            html += `<th class=""text-end"">Total</th><th class=""text-center"" style=""color:#10b981;"">Disponible</th><th class=""text-center"" style=""color:#f59e0b;"">Por Entregar</th><th class=""text-center"" style=""color:#3b82f6;"">Por Recibir</th></tr>`;
            document.getElementById('headerAlmacen').innerHTML = html;
");
                WriteLiteral(@"        }

        function renderTable() {
            const body = document.getElementById('bodyAlmacen');
            const grouped = {};
            allData.forEach(row => {
                if (!grouped[row.codigo]) {
                    grouped[row.codigo] = { 
                        nombre: row.nombre, 
                        codigo: row.codigo, 
                        precioBase: row.precioBase || 0,
                        salePriceTypeID: row.salePriceTypeID || row.SalePriceTypeID || 0,
                        escalasJson: row.escalasJson || row.EscalasJson,
                        existencias: {},
                        disponibles: {},
                        porEntregar: 0,
                        porRecibir: 0,
                        enTransito: 0
                    };
                }
                grouped[row.codigo].existencias[row.DepotID] = row.existencia;
                grouped[row.codigo].disponibles[row.DepotID] = row.disponible;
                grouped[row.codigo].porEntregar +");
                WriteLiteral(@"= (row.porEntregar || 0);
                grouped[row.codigo].porRecibir += (row.porRecibir || 0);
                grouped[row.codigo].enTransito += (row.enTransito || 0);
            });

            let html = """";
            Object.values(grouped).forEach(prod => {
                let totalProd = 0;
                
                let badgeHtml = '';
                if (parseInt(prod.salePriceTypeID) === 1) {
                    let tooltipText = ""Descuentos por volumen:\\n"";
                    try {
                        const escs = prod.escalasJson;
                        const escalas = escs ? (typeof escs === 'string' ? JSON.parse(escs) : escs) : [];
                        if(escalas && escalas.length > 0) {
                            escalas.forEach(esc => {
                                tooltipText += `- Desde ${esc.VolumeUntil || esc.volumeUntil} piezas: ${esc.SalePricePercent || esc.salePricePercent}% desc.\\n`;
                            });
                        } else { tooltipText ");
                WriteLiteral(@"+= ""Escalas no definidas""; }
                    } catch(e){}
                    badgeHtml = `<span class=""badge-mayoreo"" title=""${escHtml(tooltipText)}"">🛍️</span>`;
                }

                html += `<tr>
                    <td>${escHtml(prod.codigo)}</td>
                    <td><div class=""desc-prod""><span>${escHtml(prod.nombre)}</span>${badgeHtml}</div></td>
                    <td class=""text-end fw-bold text-success"">$${parseFloat(prod.precioBase).toLocaleString('es-MX', { minimumFractionDigits: 2 })}</td>`;
                    
                bodegas.forEach(b => {
                    const cant = prod.existencias[b.DepotID] || 0;
                    totalProd += cant;
                    html += `<td class=""text-center ${cant > 0 ? 'fw-bold' : 'text-muted opacity-50'}"">${cant}</td>`;
                });
                html += `<td class=""text-end fw-bold text-primary"">${totalProd}</td>`;
                const disp = Object.values(prod.disponibles).reduce((a,b) => a + b, 0);
                html += `<td class=""text");
                WriteLiteral(@"-center ${disp > 0 ? 'fw-bold text-success' : 'text-muted'}"">${disp}</td>`;
                html += `<td class=""text-center ${prod.porEntregar > 0 ? 'text-warning fw-bold' : 'text-muted opacity-50'}"">${prod.porEntregar}</td>`;
                html += `<td class=""text-center ${prod.porRecibir > 0 ? 'text-info fw-bold' : 'text-muted opacity-50'}"">${prod.porRecibir}</td>`;
                html += `</tr>`;
            });
            body.innerHTML = html || '<tr><td colspan=""10"" class=""text-center p-4"">No se encontraron datos.</td></tr>';
        }

        function switchView(view) {
            document.getElementById('tabExistencia').classList.toggle('active', view === 'existencia');
            document.getElementById('tabMovimientos').classList.toggle('active', view === 'movimientos');
            document.getElementById('tabConteo').classList.toggle('active', view === 'conteo');

            document.getElementById('view-existencia').style.display = view === 'existencia' ? 'block' : 'none';
            doc");
                WriteLiteral(@"ument.getElementById('view-movimientos').style.display = view === 'movimientos' ? 'block' : 'none';
            document.getElementById('view-conteo').style.display = view === 'conteo' ? 'block' : 'none';

            if (view === 'movimientos') {
                cargarTraspasos();
            } else if (view === 'conteo') {
                cargarInventarioActual();
            }
        }

        async function cargarTraspasos() {
            const container = document.getElementById('bodyMovimientos');
            container.innerHTML = '<div class=""text-center py-5 text-muted"">Cargando movimientos...</div>';
            try {
                const res = await fetch('/Almacen/api/movimientos');
                if (!res.ok) throw new Error();
                const docs = await res.json();
                if (!docs || !docs.length) {
                    container.innerHTML = '<div class=""text-center py-4 text-muted""><i class=""bi bi-inbox"" style=""font-size:2rem;""></i><p class=""mt-2"">No hay movimientos de Entra");
                WriteLiteral(@"da/Salida registrados.</p></div>';
                    return;
                }
                let html = '';
                docs.forEach(doc => {
                    const isEntrada = doc.tipo === 'Entrada';
                    const color = isEntrada ? '#10b981' : '#ef4444';
                    const icon = isEntrada ? 'box-arrow-in-down' : 'box-arrow-up';
                    const bg = isEntrada ? 'rgba(16,185,129,0.08)' : 'rgba(239,68,68,0.08)';
                    const estadoColor = doc.estado === 'Cancelado' ? '#94a3b8' : color;
                    const fecha = new Date(doc.fecha).toLocaleDateString('es-MX', { day:'2-digit', month:'short', year:'numeric' });
                    const hora = doc.creadoEn ? new Date(doc.creadoEn).toLocaleTimeString('es-MX', { hour:'2-digit', minute:'2-digit' }) : '';
                    html += `
                    <div style=""background:${bg}; border-left: 3px solid ${estadoColor}; border-radius: 6px; padding: 6px 10px; margin-bottom: 4px; cursor: pointer; transiti");
                WriteLiteral(@"on: all .15s ease;""
                         ondblclick=""toggleDetalleDoc(${doc.id}, this)""
                         onmouseenter=""this.style.boxShadow='0 2px 8px rgba(0,0,0,0.06)'"" 
                         onmouseout=""this.style.boxShadow=''"">
                        <div class=""d-flex justify-content-between align-items-center"">
                            <div class=""d-flex align-items-center gap-2"">
                                <div style=""width:28px;height:28px;border-radius:6px;background:${estadoColor};display:flex;align-items:center;justify-content:center;"">
                                    <i class=""bi bi-${icon} text-white"" style=""font-size:0.72rem;""></i>
                                </div>
                                <div>
                                    <span class=""fw-bold"" style=""font-size:0.78rem;"">${escHtml(doc.tipo)} #${escHtml(doc.id)}</span>
                                    <span class=""text-muted"" style=""font-size:0.68rem;"">Folio ${escHtml(doc.folio)}</span>
                                    <");
                WriteLiteral(@"span class=""text-muted"" style=""font-size:0.65rem; margin-left:6px;""><i class=""bi bi-calendar3""></i> ${fecha} ${hora}</span>
                                </div>
                            </div>
                            <div class=""d-flex align-items-center gap-2"">
                                <span class=""fw-bold"" style=""font-size:0.78rem; color:${estadoColor};"">${doc.totalItems} prod</span>
                                <span class=""fw-bold"" style=""font-size:0.78rem; color:${estadoColor};"">${doc.totalUnidades} uds</span>
                                <span class=""badge rounded-pill"" style=""background:${estadoColor}; font-size:0.62rem; padding: 2px 8px;"">${escHtml(doc.estado)}</span>
                                <i class=""bi bi-chevron-down text-muted"" style=""font-size:0.7rem;""></i>
                            </div>
                        </div>
                        <div id=""detalle-${doc.id}"" style=""display:none; margin-top:6px; padding-left:36px;""></div>
                    </div>`;
           ");
                WriteLiteral(@"     });
                container.innerHTML = html;
            } catch { container.innerHTML = '<div class=""text-danger text-center p-3"">Error al cargar movimientos.</div>'; }
        }

        async function cargarInventarioActual() {
            const body = document.getElementById('bodyConteo');
            const liveSection = document.getElementById('conteoLiveSection');
            try {
                const st = await fetch(`/Almacen/api/trigger-status?sucursalId=${getSucursalActual()}`);
                const stData = await st.json();
                if (!stData.enabled) {
                    liveSection.style.display = 'none';
                    cargarHistorialInventario();
                    return;
                }
                liveSection.style.display = 'block';
                const res = await fetch(`/Almacen/api/inventario/actual?sucursalId=${getSucursalActual()}`);
                if (!res.ok) throw new Error();
                const data = await res.json();
                body.inne");
                WriteLiteral(@"rHTML = '';
                if (!data || !data.length) {
                    body.innerHTML = '<tr><td colspan=""3"" class=""text-center p-4 text-muted""><i class=""bi bi-hourglass-split""></i> Inventario activo. Esperando escaneos...</td></tr>';
                } else {
                    data.forEach(item => {
                        body.innerHTML += `<tr>
                            <td class=""font-monospace"" style=""font-size:0.72rem;"">${escHtml(item.codigo)}</td>
                            <td class=""fw-semibold"">${escHtml(item.nombre)}</td>
                            <td class=""text-center fw-bold text-primary"">${escHtml(item.cantidad)}</td>
                        </tr>`;
                    });
                }
                cargarHistorialInventario();
            } catch {
                liveSection.style.display = 'none';
                cargarHistorialInventario();
            }
        }

        async function cargarHistorialInventario() {
            const container = document.getElementById('historialBody');
          ");
                WriteLiteral(@"  try {
                const res = await fetch('/Almacen/api/inventario/historial');
                if (!res.ok) throw new Error();
                const docs = await res.json();
                if (!docs || !docs.length) {
                    container.innerHTML = '<div class=""text-center py-4 text-muted""><i class=""bi bi-inbox"" style=""font-size:2rem;""></i><p class=""mt-2"">Sin documentos de inventario registrados.</p></div>';
                    return;
                }
                let html = '';
                docs.forEach(doc => {
                    const estadoColor = doc.estado === 'Activo' ? '#10b981' : doc.estado === 'Procesado' ? '#3b82f6' : '#94a3b8';
                    const estadoIcon = doc.estado === 'Activo' ? 'broadcast' : doc.estado === 'Procesado' ? 'check-circle-fill' : 'x-circle';
                    const estadoBg = doc.estado === 'Activo' ? 'rgba(16,185,129,0.1)' : doc.estado === 'Procesado' ? 'rgba(59,130,246,0.1)' : 'rgba(148,163,184,0.08)';
                    const fecha = new ");
                WriteLiteral(@"Date(doc.fecha).toLocaleDateString('es-MX', { day:'2-digit', month:'short', year:'numeric' });
                    const hora = doc.creadoEn ? new Date(doc.creadoEn).toLocaleTimeString('es-MX', { hour:'2-digit', minute:'2-digit' }) : '';
                    html += `
                    <div class=""historial-card"" style=""background:${estadoBg}; border-left: 3px solid ${estadoColor}; border-radius: 6px; padding: 6px 10px; margin-bottom: 4px; cursor: pointer; transition: all .15s ease;""
                         ondblclick=""toggleDetalleDoc(${doc.id}, this)"" 
                         onmouseenter=""this.style.boxShadow='0 2px 8px rgba(0,0,0,0.06)'"" 
                         onmouseout=""this.style.boxShadow=''"">
                        <div class=""d-flex justify-content-between align-items-center"">
                            <div class=""d-flex align-items-center gap-2"">
                                <div style=""width:28px;height:28px;border-radius:6px;background:${estadoColor};display:flex;align-items:center;ju");
                WriteLiteral(@"stify-content:center;"">
                                    <i class=""bi bi-${estadoIcon} text-white"" style=""font-size:0.72rem;""></i>
                                </div>
                                <div>
                                    <span class=""fw-bold"" style=""font-size:0.78rem;"">Doc #${escHtml(doc.id)}</span>
                                    <span class=""text-muted"" style=""font-size:0.68rem;"">Folio ${escHtml(doc.folio)}</span>
                                    <span class=""text-muted"" style=""font-size:0.65rem; margin-left:6px;""><i class=""bi bi-calendar3""></i> ${fecha} ${hora}</span>
                                </div>
                            </div>
                            <div class=""d-flex align-items-center gap-2"">
                                <span class=""fw-bold"" style=""font-size:0.78rem; color:${estadoColor};"">${doc.totalItems} prod</span>
                                <span class=""fw-bold"" style=""font-size:0.78rem; color:${estadoColor};"">${doc.totalUnidades} uds</span>
               ");
                WriteLiteral(@"                 <span class=""badge rounded-pill"" style=""background:${estadoColor}; font-size:0.62rem; padding: 2px 8px;"">${escHtml(doc.estado)}</span>
                                <i class=""bi bi-chevron-down text-muted"" style=""font-size:0.7rem;""></i>
                            </div>
                        </div>
                        ${doc.comentario ? `<div class=""text-muted"" style=""font-size:0.68rem; padding-left:36px;""><i class=""bi bi-chat-left-text""></i> ${escHtml(doc.comentario)}</div>` : ''}
                        <div id=""detalle-${doc.id}"" style=""display:none; margin-top:6px; padding-left:36px;""></div>
                    </div>`;
                });
                container.innerHTML = html;
            } catch { container.innerHTML = '<div class=""text-danger text-center p-3"">Error al cargar historial.</div>'; }
        }

        async function toggleDetalleDoc(docId, card) {
            const detalle = document.getElementById(`detalle-${docId}`);
            const chevron = card.querySelector('.bi-chevro");
                WriteLiteral(@"n-down, .bi-chevron-up');
            if (detalle.style.display !== 'none') {
                detalle.style.display = 'none';
                if (chevron) { chevron.classList.remove('bi-chevron-up'); chevron.classList.add('bi-chevron-down'); }
                return;
            }
            detalle.innerHTML = '<div class=""text-muted small""><i class=""bi bi-hourglass-split""></i> Cargando partidas...</div>';
            detalle.style.display = 'block';
            if (chevron) { chevron.classList.remove('bi-chevron-down'); chevron.classList.add('bi-chevron-up'); }
            try {
                const res = await fetch(`/Almacen/api/inventario/detalle/${docId}`);
                const items = await res.json();
                if (!items || !items.length) {
                    detalle.innerHTML = '<div class=""text-muted small"">Sin partidas registradas.</div>';
                    return;
                }
                let tbl = `<table class=""table table-sm table-bordered mb-0"" style=""font-size:0.82rem; b");
                WriteLiteral(@"order-radius:8px; overflow:hidden;"">
                    <thead style=""background:#f1f5f9;""><tr><th>Código</th><th>Descripción</th><th class=""text-center"">Cantidad</th><th>Comentario</th></tr></thead><tbody>`;
                items.forEach(it => {
                    tbl += `<tr><td><span class=""badge bg-dark bg-opacity-75"">${escHtml(it.codigo)}</span></td><td>${escHtml(it.nombre)}</td>
                            <td class=""text-center fw-bold text-primary"">${escHtml(it.cantidad)}</td>
                            <td class=""text-muted small"">${escHtml(it.comentario || '')}</td></tr>`;
                });
                tbl += '</tbody></table>';
                detalle.innerHTML = tbl;
            } catch { detalle.innerHTML = '<div class=""text-danger small"">Error al cargar detalle.</div>'; }
        }

        async function aplicarInventario() {
            if (!confirm('⚠️ ATENCIÓN: Esto comparará el conteo escaneado contra las existencias del sistema y generará automáticamente documentos de Entrada (sobrante) y/o Salida (faltante) en CONT");
                WriteLiteral(@"PAQi.\n\n¿Desea continuar?')) return;
            
            try {
                const res = await fetch(`/Almacen/api/inventario/aplicar?sucursalId=${getSucursalActual()}`, { method: ""POST"" });
                const data = await res.json();
                
                if (data.success) {
                    let msg = '✅ INVENTARIO APLICADO EXITOSAMENTE\n\n';
                    if (data.totalEntradas > 0) msg += `📥 Entrada de Almacén: ${data.totalEntradas} productos (Doc #${data.entradaDocId})\n`;
                    if (data.totalSalidas > 0) msg += `📤 Salida de Almacén: ${data.totalSalidas} productos (Doc #${data.salidaDocId})\n`;
                    if (data.sinCambio > 0) msg += `✔️ Sin diferencia: ${data.sinCambio} productos\n`;
                    msg += '\nLos ajustes ya están registrados en BriteVex.';
                    alert(msg);
                } else {
                    alert('❌ Error: ' + (data.message || 'Error desconocido'));
                }
            } catch (e) {
         ");
                WriteLiteral(@"       alert('❌ Error de conexión: ' + e.message);
            }
        }

        // Nuevo Traspaso
        const inputBusquedaTrans = document.getElementById('inputBuscarProdTraspaso');
        const resBusquedaTrans = document.getElementById('resBusquedaTraspaso');

        inputBusquedaTrans.addEventListener('input', async (e) => {
            const query = e.target.value.trim();
            if (query.length < 2) { resBusquedaTrans.classList.add('d-none'); return; }
            const res = await fetch(`/Almacen/api/productos/busqueda?query=${encodeURIComponent(query)}`);
            const data = await res.json();
            resBusquedaTrans.innerHTML = '';
            data.forEach(p => {
                const a = document.createElement('a');
                a.className = 'list-group-item list-group-item-action';
                a.innerHTML = `<strong>${escHtml(p.nombre)}</strong> <small>${escHtml(p.codigoBarras)}</small>`;
                a.onclick = () => {
                    if (!itemsTraspaso.find(it => it.codigoBarras === p.codigoBarra");
                WriteLiteral(@"s)) {
                        itemsTraspaso.push({ ...p, cantidad: 1 });
                        renderItemsTraspaso();
                    }
                    resBusquedaTrans.classList.add('d-none');
                    inputBusquedaTrans.value = '';
                };
                resBusquedaTrans.appendChild(a);
            });
            resBusquedaTrans.classList.remove('d-none');
        });

        function renderItemsTraspaso() {
            const tbody = document.getElementById('listaItemsTraspaso');
            tbody.innerHTML = '';
            itemsTraspaso.forEach((it, idx) => {
                tbody.innerHTML += `<tr>
                    <td>${escHtml(it.nombre)}</td>
                    <td><input type=""number"" class=""form-control form-control-sm text-center"" value=""${escHtml(it.cantidad)}"" onchange=""itemsTraspaso[${idx}].cantidad=this.value""></td>
                    <td><button class=""btn btn-sm text-danger"" onclick=""itemsTraspaso.splice(${idx},1);renderItemsTraspaso()""><i class=""bi bi-trash""></i></butt");
                WriteLiteral(@"on></td>
                </tr>`;
            });
        }

        async function guardarTraspaso() {
            const payload = {
                sucursalOrigenId: document.getElementById('traspasoOrigen').value,
                sucursalDestinoId: document.getElementById('traspasoDestino').value,
                usuarioSolicita: 'Admin',
                detalles: itemsTraspaso.map(it => ({ codigoBarras: it.codigoBarras, descripcion: it.nombre, cantidadSolicitada: it.cantidad }))
            };
            if (!payload.sucursalOrigenId || !payload.sucursalDestinoId || !itemsTraspaso.length) return Swal.fire('Error', 'Datos incompletos', 'error');

            const res = await fetch('/Almacen/api/traspasos/crear', { method: 'POST', headers: { 'Content-Type': 'application/json' }, body: JSON.stringify(payload) });
            if (res.ok) {
                Swal.fire('Éxito', 'Traspaso solicitado', 'success');
                bootstrap.Modal.getInstance(document.getElementById('modalTraspaso')).hide();
       ");
                WriteLiteral(@"         itemsTraspaso = []; renderItemsTraspaso(); cargarDatos();
            }
        }

        function actualizarKPIs() {
            document.getElementById('totalProductos').innerText = [...new Set(allData.map(d => d.codigo))].length;
            document.getElementById('totalBodegas').innerText = bodegas.length;
            const totals = {};
            allData.forEach(d => totals[d.codigo] = (totals[d.codigo] || 0) + d.existencia);
            document.getElementById('stockBajo').innerText = Object.values(totals).filter(t => t < 5).length;
        }

        function filtrarTabla() {
            const q = document.getElementById('buscadorAlmacen').value.toLowerCase();
            document.querySelectorAll('#bodyAlmacen tr').forEach(r => r.style.display = r.innerText.toLowerCase().includes(q) ? '' : 'none');
        }

        function abrirmModalTraspaso() { new bootstrap.Modal(document.getElementById('modalTraspaso')).show(); }

        // === TRIGGER BLOQUEO INVENTARIO ===
        // triggerInsta");
                WriteLiteral(@"lled = false → mostrar ""No instalado"" + activar abrirá modal de instalación
        // antes era catch silencioso; ahora si falla el endpoint mostramos un warning visible.
        let triggerInstalled = true;
        async function checkTriggerStatus() {
            const badge = document.getElementById('triggerBadge');
            const status = document.getElementById('triggerStatus');
            const text = document.getElementById('triggerText');
            try {
                const res = await fetch('/Almacen/api/trigger-status');
                if (!res.ok) {
                    badge.classList.remove('d-none');
                    status.className = 'badge rounded-pill px-3 py-2 d-flex align-items-center gap-2 bg-secondary text-white';
                    text.innerText = 'Sin estado (HTTP ' + res.status + ')';
                    return;
                }
                const data = await res.json();
                badge.classList.remove('d-none');
                triggerInstalled = data.instal");
                WriteLiteral(@"led !== false; // default true por compat
                if (!triggerInstalled) {
                    status.className = 'badge rounded-pill px-3 py-2 d-flex align-items-center gap-2 bg-warning text-dark';
                    status.style.cursor = 'pointer';
                    text.innerHTML = '<i class=""bi bi-exclamation-triangle""></i> No instalado';
                    currentInventarioDocId = 0;
                    document.getElementById('btnEscaner').style.setProperty('display', 'none', 'important');
                } else if (data.enabled) {
                    status.className = 'badge rounded-pill px-3 py-2 d-flex align-items-center gap-2 bg-success text-white';
                    status.style.cursor = 'pointer';
                    text.innerText = 'Bloqueo Activo';
                    currentInventarioDocId = data.documentId || 0;
                    document.getElementById('btnEscaner').style.setProperty('display', 'flex', 'important');
                } else {
                    status.classNa");
                WriteLiteral(@"me = 'badge rounded-pill px-3 py-2 d-flex align-items-center gap-2 bg-danger bg-opacity-75 text-white';
                    status.style.cursor = 'pointer';
                    text.innerText = 'Bloqueo Inactivo';
                    currentInventarioDocId = 0;
                    document.getElementById('btnEscaner').style.setProperty('display', 'none', 'important');
                }
            } catch (e) {
                // Antes este catch era silencioso. Ahora al menos mostramos algo en consola
                // y dejamos el badge gris para que el operador sepa que hubo problema.
                console.warn('[Inventario] No se pudo leer estado del trigger:', e);
                badge.classList.remove('d-none');
                status.className = 'badge rounded-pill px-3 py-2 d-flex align-items-center gap-2 bg-secondary text-white';
                text.innerText = 'Sin conexión';
            }
        }

        async function instalarTriggerInventario() {
            const conf = await Swal.fire({
");
                WriteLiteral(@"                title: '¿Instalar trigger de bloqueo?',
                html: `<p class=""text-muted"">Se crearán los triggers <code>trg_Enlace_BloqueoInventario</code> y <code>trg_Enlace_BloqueoInventario_Doc</code> en la BD LORLEREL de la empresa activa.</p>
                       <p class=""text-muted small"">Esta operación solo se ejecuta una vez por empresa. Si ya existen, se recrearán.</p>`,
                icon: 'info', showCancelButton: true,
                confirmButtonText: '<i class=""bi bi-download""></i> Instalar',
                cancelButtonText: 'Cancelar',
                confirmButtonColor: '#3b82f6'
            });
            if (!conf.isConfirmed) return false;
            try {
                const res = await fetch('/Almacen/api/trigger-install', { method:'POST' });
                const data = await res.json();
                if (res.ok && data.success) {
                    await Swal.fire({ icon:'success', title:'Trigger instalado', text: data.message || 'OK', timer: 2500 });
           ");
                WriteLiteral(@"         await checkTriggerStatus();
                    return true;
                } else {
                    await Swal.fire({ icon:'error', title:'Error al instalar', text: data.message || 'Falló la instalación.' });
                    return false;
                }
            } catch (e) {
                await Swal.fire({ icon:'error', title:'Error de red', text: e.message });
                return false;
            }
        }

        async function toggleTrigger() {
            // Si el trigger no está instalado, redirigir a instalación en lugar de
            // intentar activar (lo cual generaría error 500 críptico del SqlException 4707).
            if (!triggerInstalled) {
                const ok = await instalarTriggerInventario();
                if (!ok) return;
                // Tras instalar, abrir el toggle normal para que el usuario active.
            }

            const { isConfirmed, isDenied } = await Swal.fire({
                title: 'Bloqueo de Inventario Físico',
       ");
                WriteLiteral(@"         html: `<p class=""text-muted"">Este control activa o desactiva el <strong>trigger de protección</strong> que bloquea ventas y traspasos cuando hay un inventario físico abierto en BriteVex.</p>`,
                showCancelButton: true,
                showDenyButton: true,
                confirmButtonText: '<i class=""bi bi-shield-check""></i> Activar',
                denyButtonText: '<i class=""bi bi-shield-slash""></i> Desactivar',
                cancelButtonText: 'Cerrar',
                confirmButtonColor: '#10b981',
                denyButtonColor: '#ef4444'
            });
            if (isConfirmed || isDenied) {
                const action = isConfirmed ? 'enable' : 'disable';
                try {
                    const res = await fetch(`/Almacen/api/trigger-toggle?action=${action}`, { method: 'POST' });
                    // Antes asumíamos texto plano en error; ahora el endpoint devuelve JSON.
                    let data;
                    try { data = await res.json(); } catch { da");
                WriteLiteral(@"ta = { message: 'Respuesta no JSON del servidor.' }; }

                    if (res.ok) {
                        const msg = action === 'enable'
                            ? `Documento de Inventario Físico creado: #${data.documentId}. Las ventas quedan bloqueadas.`
                            : 'Bloqueo desactivado. Las ventas pueden continuar.';
                        Swal.fire({ icon: 'success', title: action === 'enable' ? '🛡️ Bloqueo Activado' : 'Bloqueo Desactivado', text: msg, timer: 4000, showConfirmButton: true });

                        if (action === 'enable') {
                            currentInventarioDocId = data.documentId;
                            document.getElementById('btnEscaner').style.setProperty('display', 'flex', 'important');
                        } else {
                            currentInventarioDocId = 0;
                            document.getElementById('btnEscaner').style.setProperty('display', 'none', 'important');
                        }
                    ");
                WriteLiteral(@"} else {
                        // Si el backend reporta needsInstall=true, ofrecer instalar al instante.
                        if (data && data.needsInstall) {
                            const inst = await Swal.fire({
                                icon:'warning',
                                title:'Trigger no instalado',
                                text: data.message + ' ¿Instalarlo ahora?',
                                showCancelButton: true,
                                confirmButtonText: 'Instalar ahora'
                            });
                            if (inst.isConfirmed) await instalarTriggerInventario();
                        } else {
                            Swal.fire({ icon: 'error', title: 'No se pudo cambiar el estado', text: (data && data.message) || 'Error desconocido.' });
                        }
                    }
                    checkTriggerStatus();
                } catch(e) { Swal.fire({ icon: 'error', title: 'Error de conexión', text: e.message ");
                WriteLiteral(@"}); }
            }
        }

        // === ESCANER DE INVENTARIO ===
        let scannedItems = [];
        let currentInventarioDocId = 0;

        function abrirEscaner() {
            if (currentInventarioDocId <= 0) {
                Swal.fire('Atención', 'Debes ACTIVAR el Bloqueo de Inventario primero para generar el documento en BriteVex.', 'warning');
                return;
            }
            scannedItems = [];
            renderTablaEscaner();
            const modal = new bootstrap.Modal(document.getElementById('modalEscaner'));
            modal.show();
            setTimeout(() => document.getElementById('escanerInput').focus(), 500);
        }

        document.getElementById('escanerInput')?.addEventListener('keyup', function(e) {
            if (e.key === 'Enter') {
                let code = this.value.trim();
                if (code) {
                    let existing = scannedItems.find(x => x.codigo === code);
                    if (existing) {
                        existing.c");
                WriteLiteral(@"antidad += 1;
                    } else {
                        // Buscar el nombre en la caché (allData)
                        let productInfo = allData.find(x => x.codigo === code || (x.codigoBarras && x.codigoBarras === code));
                        let nombre = productInfo ? productInfo.nombre : 'Producto Desconocido';
                        scannedItems.push({ codigo: code, nombre: nombre, cantidad: 1 });
                    }
                    renderTablaEscaner();
                    
                    try {
                        let ctx = new (window.AudioContext || window.webkitAudioContext)();
                        let osc = ctx.createOscillator();
                        let gain = ctx.createGain();
                        osc.connect(gain);
                        gain.connect(ctx.destination);
                        osc.type = 'sine';
                        osc.frequency.value = 800;
                        gain.gain.setValueAtTime(0.1, ctx.currentTime);
                        ");
                WriteLiteral(@"osc.start();
                        osc.stop(ctx.currentTime + 0.1);
                    } catch(ex) {}
                }
                this.value = '';
                this.focus();
            }
        });

        function renderTablaEscaner() {
            const tbody = document.getElementById('tablaEscaner');
            if (scannedItems.length === 0) {
                tbody.innerHTML = '<tr><td colspan=""3"" class=""text-center text-muted py-4"">No hay artículos escaneados.</td></tr>';
                return;
            }
            
            let html = '';
            scannedItems.forEach((it, idx) => {
                html += `<tr>
                    <td class=""align-middle"">
                        <div class=""fw-bold"">${escHtml(it.codigo)}</div>
                        <div class=""small text-muted text-truncate"" style=""max-width: 250px;"" title=""${escHtml(it.nombre)}"">${escHtml(it.nombre)}</div>
                    </td>
                    <td>
                        <div class=""input-group input-group-sm"">
           ");
                WriteLiteral(@"                 <button class=""btn btn-outline-secondary"" onclick=""ajustarEscaner(${idx}, -1)"">-</button>
                            <input type=""number"" class=""form-control text-center fw-bold"" value=""${it.cantidad}"" onchange=""scannedItems[${idx}].cantidad=parseFloat(this.value)||0"">
                            <button class=""btn btn-outline-secondary"" onclick=""ajustarEscaner(${idx}, 1)"">+</button>
                        </div>
                    </td>
                    <td class=""align-middle"">
                        <button class=""btn btn-sm text-danger"" onclick=""scannedItems.splice(${idx},1);renderTablaEscaner(); document.getElementById('escanerInput').focus();""><i class=""bi bi-trash""></i></button>
                    </td>
                </tr>`;
            });
            tbody.innerHTML = html;
        }

        function ajustarEscaner(idx, delta) {
            scannedItems[idx].cantidad += delta;
            if (scannedItems[idx].cantidad <= 0) scannedItems.splice(idx, 1);
            renderT");
                WriteLiteral(@"ablaEscaner();
            document.getElementById('escanerInput').focus();
        }

        async function guardarConteoInventario() {
            if (scannedItems.length === 0) return Swal.fire('Error', 'No hay productos escaneados', 'error');
            if (currentInventarioDocId <= 0) return Swal.fire('Error', 'No hay documento de inventario activo.', 'error');

            try {
                const res = await fetch('/Almacen/api/inventario/inyectar', {
                    method: 'POST',
                    headers: { 'Content-Type': 'application/json' },
                    body: JSON.stringify({
                        documentId: currentInventarioDocId,
                        items: scannedItems
                    })
                });
                
                const data = await res.json();
                if (res.ok && data.success) {
                    scannedItems = [];
                    renderTablaEscaner();
                    bootstrap.Modal.getInstance(document.getElementByI");
                WriteLiteral("d('modalEscaner')).hide();\n                    await Swal.fire('Éxito', 'Las partidas se han inyectado correctamente al documento en BriteVex.', 'success');\n                    switchView('conteo');\n                } else {\n                    Swal.fire('Error', data.message || data.error || 'Ocurrió un problema al inyectar el conteo.', 'error');\n                }\n            } catch(e) {\n                Swal.fire('Error', 'Problema de conexión.', 'error');\n            }\n        }\n\n        document.addEventListener('DOMContentLoaded', () => { cargarDatos(); checkTriggerStatus(); });\n    </script>\n");
                return;
            }
            );
        }
        #pragma warning restore 1998
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IJsonHelper Json { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IHtmlHelper<dynamic> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
