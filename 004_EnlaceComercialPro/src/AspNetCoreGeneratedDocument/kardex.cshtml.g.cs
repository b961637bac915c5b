#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_kardex), @"mvc.1.0.view", @"/Modulos/Inventarios/Views/Kardex.cshtml")]

namespace AspNetCoreGeneratedDocument
{
    #line default
    using System;
    using System.Linq;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Builder;
    using Microsoft.AspNetCore.Components;
    using Microsoft.AspNetCore.Hosting;
    using Microsoft.AspNetCore.Http;
    using Microsoft.AspNetCore.Http.Extensions;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
#nullable restore
#line (1,2)-(1,26) "Views/EnlaceComercialPro/kardex.cshtml"

#line default
#line hidden
#nullable disable
}
namespace AspNetCoreGeneratedDocument
{
    #line default
    using System;
    using System.Linq;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Builder;
    using Microsoft.AspNetCore.Components;
    using Microsoft.AspNetCore.Hosting;
    using Microsoft.AspNetCore.Http;
    using Microsoft.AspNetCore.Http.Extensions;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
#nullable restore
#line (2,2)-(2,35) "Views/EnlaceComercialPro/kardex.cshtml"

#line default
#line hidden
#nullable disable
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/kardex.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_EnlaceComercialPro_kardex : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #line hidden
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line (4,1)-(4,94) "Views/EnlaceComercialPro/kardex.cshtml"
            Layout = Context.Request.Headers["X-Requested-With"] == "XMLHttpRequest" ? null : "~/Views/Shared/_Layout.cshtml";
            ViewData["Title"] = "Kardex 360°";
            ViewData["Subtitle"] = "Análisis inteligente de inventario por producto — KPIs derivados, predicciones y cruce con ventas.";
            ViewData["MenuActivo"] = "Reportes";

#line default
#line hidden
#nullable disable
            WriteLiteral(@"
<div class=""container-fluid p-0"">
    <div id=""contenidoSistema"">

        <!-- Header con búsqueda de producto -->
        <div class=""premium-card border-0 shadow-sm mb-3"">
            <div class=""card-body py-3"">
                <div class=""row g-2 align-items-end"">
                    <div class=""col-lg-5"">
                        <label class=""form-label small fw-bold text-uppercase"">Producto</label>
                        <div class=""position-relative"">
                            <input type=""text"" class=""form-control"" id=""searchProducto"" placeholder=""Buscar por clave o nombre..."" autocomplete=""off"">
                            <div id=""autocompleteResults"" class=""position-absolute bg-white border rounded shadow w-100 mt-1"" style=""display:none; z-index:1000; max-height:300px; overflow-y:auto;""></div>
                        </div>
                        <small class=""text-muted"" id=""productoSeleccionado""><i class=""bi bi-info-circle me-1""></i> Escribe al menos 2 caracteres y selecciona un producto</small>
                    </div>
                    <div class=""col-lg-3"">
                        <label class=""form-label small fw-bold text-uppercase"">Almacén</label>
                        <select class=""form-select"" id=""filtroAlmacen"">
                            <option");
            BeginWriteAttribute("value", " value=\"", 1635, "\"", 1643, 0);
            EndWriteAttribute();
            WriteLiteral(@">Todos los almacenes</option>
                        </select>
                    </div>
                    <div class=""col-lg-2"">
                        <label class=""form-label small fw-bold text-uppercase"">Desde</label>
                        <input type=""date"" class=""form-control"" id=""filtroFrom"">
                    </div>
                    <div class=""col-lg-2"">
                        <label class=""form-label small fw-bold text-uppercase"">Hasta</label>
                        <input type=""date"" class=""form-control"" id=""filtroTo"">
                    </div>
                </div>
            </div>
        </div>

        <!-- KPIs inteligentes (ECP-derivados) -->
        <div class=""row g-3 mb-4"" id=""kpisKardex"" style=""display:none;"">
            <div class=""col-md-3"">
                <div class=""premium-card border-0 border-start border-primary border-4 shadow-sm"">
                    <div class=""card-body py-3"">
                        <p class=""small text-muted mb-1 fw-bold text-uppercase""><i class=""bi bi-box-seam me-1""></i> Saldo Actual</p>
                        <h4 class=""fw-bold text-primary mb-0"" id=""kpiSaldo"">—</h4>
                        <small class=""text-muted"">unidades en existencia</small>
                    </div>
                </div>
            </div>
            <div class=""col-md-3"">
                <div class=""premium-card border-0 border-start border-info border-4 shadow-sm"">
                    <div class=""card-body py-3"">
                        <p class=""small text-muted mb-1 fw-bold text-uppercase""><i class=""bi bi-hourglass-split me-1""></i> Cobertura</p>
                        <h4 class=""fw-bold text-info mb-0"" id=""kpiCobertura"">—</h4>
                        <small class=""text-muted"">días al ritmo actual</small>
                    </div>
                </div>
            </div>
            <div class=""col-md-3"">
                <div class=""premium-card border-0 border-start border-warning border-4 shadow-sm"">
                    <div class=""card-body py-3"">
                        <p class=""small text-muted mb-1 fw-bold text-uppercase""><i class=""bi bi-arrow-repeat me-1""></i> Rotación</p>
                        <h4 class=""fw-bold text-warning mb-0"" id=""kpiRotacion"">—</h4>
                        <small class=""text-muted"">veces/mes</small>
                    </div>
                </div>
            </div>
            <div class=""col-md-3"">
                <div class=""premium-card border-0 border-start border-danger border-4 shadow-sm"">
                    <div class=""card-body py-3"">
                        <p class=""small text-muted mb-1 fw-bold text-uppercase""><i class=""bi bi-exclamation-triangle me-1""></i> Stock-Out Predicho</p>
                        <h4 class=""fw-bold text-danger mb-0"" id=""kpiStockOut"">—</h4>
                        <small class=""text-muted"" id=""kpiStockOutSub"">predicción ECP</small>
                    </div>
                </div>
            </div>
        </div>

        <!-- Estado vacío inicial -->
        <div id=""estadoVacio"" class=""text-center text-muted py-5"">
            <i class=""bi bi-search"" style=""font-size: 3rem; opacity: 0.3;""></i>
            <p class=""mt-3 fw-bold"">Selecciona un producto para ver su análisis 360°</p>
            <p class=""small"">Movimientos, predicciones de stock, rotación y top clientes en un solo lugar.</p>
        </div>

        <!-- Tabs de detalle -->
        <div class=""premium-card shadow-sm border-0"" id=""contenidoKardex"" style=""display:none;"">
            <div class=""card-body p-0"">
                <ul class=""nav nav-tabs nav-fill"" id=""tabsKardex"" role=""tablist"">
                    <li class=""nav-item""><a class=""nav-link active"" data-bs-toggle=""tab"" href=""#tabMovimientos""><i class=""bi bi-list-ul me-1""></i> Movimientos</a></li>
                    <li class=""nav-item""><a class=""nav-link"" data-bs-toggle=""tab"" href=""#tabAnalisis""><i class=""bi bi-graph-up me-1""></i> Análisis Inteligente</a></li>
                    <li class=""nav-item""><a class=""nav-link"" data-bs-toggle=""tab"" href=""#tabClientes""><i class=""bi bi-people me-1""></i> Quién Compra</a></li>
                </ul>

                <div class=""tab-content p-4"">
                    <div class=""tab-pane fade show active"" id=""tabMovimientos"">
                        <div class=""d-flex justify-content-between align-items-center mb-3"">
                            <h6 class=""fw-bold m-0""><i class=""bi bi-clock-history text-primary me-2""></i>Historial de Movimientos</h6>
                            <div>
                                <button class=""btn btn-sm btn-outline-secondary"" onclick=""copiarLinkKardex()""><i class=""bi bi-link-45deg""></i> Copiar link</button>
                                <button class=""btn btn-sm btn-outline-secondary ms-1"" onclick=""cargarMovimientos()""><i class=""bi bi-arrow-clockwise""></i> Refrescar</button>
                            </div>
                        </div>
                        <div class=""table-responsive"" style=""max-height: 500px; overflow-y: auto;"">
                            <table class=""table table-hover table-sm align-middle mb-0"">
                                <thead class=""table-light sticky-top"">
                                    <tr>
                                        <th>Fecha</th><th>Folio</th><th>Módulo</th><th>Almacén</th>
                                        <th class=""text-end"">Cantidad</th><th>Tipo</th><th class=""text-end"">Saldo</th>
                                    </tr>
                                </thead>
                                <tbody id=""tblMovimientos""><tr><td colspan=""7"" class=""text-center py-3 text-muted"">—</td></tr></tbody>
                            </table>
                        </div>
                    </div>

                    <div class=""tab-pane fade"" id=""tabAnalisis"">
                        <h6 class=""fw-bold mb-3""><i class=""bi bi-lightbulb text-warning me-2""></i>Heatmap de Movimientos (últimos 90 días)</h6>
                        <div id=""heatmapContainer"" style=""overflow-x: auto;""></div>
                        <hr class=""my-4"">
                        <h6 class=""fw-bold mb-3""><i class=""bi bi-clipboard-data me-2 text-info""></i>Detalle por día</h6>
                        <div class=""table-responsive"" style=""max-height: 300px; overflow-y: auto;"">
                            <table class=""table table-hover table-sm align-middle mb-0"">
                                <thead class=""table-light sticky-top"">
                                    <tr><th>Fecha</th><th class=""text-end""># Movs</th><th class=""text-end text-success"">Entradas</th><th class=""text-end text-danger"">Salidas</th></tr>
                                </thead>
                                <tbody id=""tblHeatmap""></tbody>
                            </table>
                        </div>
                    </div>

                    <div class=""tab-pane fade"" id=""tabClientes"">
                        <h6 class=""fw-bold mb-3""><i class=""bi bi-trophy text-warning me-2""></i>Top 20 Clientes que compran este producto (últimos 365 días)</h6>
                        <div class=""row g-3"">
                            <div class=""col-lg-5"">
                                <div style=""position: relative; height: 360px;"">
                                    <canvas id=""chartClientesProducto""></canvas>
                                </div>
                            </div>
                            <div class=""col-lg-7"">
                                <div class=""table-responsive"" style=""max-height: 360px; overflow-y: auto;"">
                                    <table class=""table table-hover table-sm align-middle mb-0"">
                                        <thead class=""table-light sticky-top"">
                                            <tr><th>#</th><th>Cliente</th><th class=""text-end"">Cant.</th><th class=""text-end"">Importe</th><th class=""text-end"">Última</th></tr>
                                        </thead>
                                        <tbody id=""tblClientesProducto""></tbody>
                                    </table>
                                </div>
                            </div>
                        </div>
                    </div>
                </div>
            </div>
        </div>

    </div>
</div>

<script src=""https://cdn.jsdelivr.net/npm/chart.js@4.4.0/dist/chart.umd.min.js""></script>
<script>
    const fmt = (n, max=2) => (n === null || n === undefined) ? '—' : new Intl.NumberFormat('es-MX', { minimumFractionDigits: max, maximumFractionDigits: max }).format(n);
    const money = n => '$' + fmt(n);
    const num = n => fmt(n, 3);
    const fechaCorta = d => d ? new Date(d).toLocaleDateString('es-MX', {day:'2-digit', month:'short', year:'numeric'}) : '—';
    const esc = s => String(s ?? '').replace(/[&<>""']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '""': '&quot;', ""'"": '&#39;' })[c]);
    let productoActual = null;
    let chartClientesProd = null;

    // ─── Autocomplete de productos ───
    let timerSearch;
    document.getElementById('searchProducto').addEventListener('input', function() {
        clearTimeout(timerSearch);
        const q = this.value.trim();
        const box = document.getElementById('autocompleteResults');
        if (q.length < 2) { box.style.display = 'none'; return; }
        timerSearch = setTimeout(async () => {
            try {
                const r = await fetch('/api/reportes/kardex/buscar-productos?q=' + encodeURIComponent(q) + '&max=15');
                const items = await r.json();
                if (items.length === 0) {
                    box.innerHTML = '<div class=""p-2 text-muted small"">Sin resultados</div>';
                } else {
                    box.innerHTML = items.map(p => `
                        <div class=""p-2 border-bottom autocomplete-item"" style=""cursor:pointer"" onclick=""seleccionarProducto(${esc(JSON.stringify(p.productID))}, ${esc(JSON.stringify(p.productKey||''))}, ${esc(JSON.stringify(p.productName||''))})"">
                            <code class=""small text-primary"">${esc(p.productKey || '')}</code> <span>${esc(p.productName || '')}</span>
                        </div>`).join('');
                }
                box.style.display = 'block';
            } catch (e) { console.error(e); }
        }, 300);
    });

    document.addEventListener('click', e => {
        if (!e.target.closest('#searchProducto') && !e.target.closest('#autocompleteResults'))
            document.getElementById('autocompleteResults').style.display = 'none';
    });

    function seleccionarProducto(id, key, name) {
        productoActual = { id, key, name };
        document.getElementById('searchProducto').value = `${key} — ${name}`;
        document.getElementById('autocompleteResults').style.display = 'none';
        document.getElementById('productoSeleccionado').innerHTML = `<i class=""bi bi-check-circle text-success me-1""></i> <code>${esc(key)}</code> · <span class=""fw-bold"">${esc(name)}</span>`;
        document.getElementById('estadoVacio').style.display = 'none';
        document.getElementById('kpisKardex').style.display = '';
        document.getElementById('contenidoKardex').style.display = '';

        actualizarUrl();
        cargarTodo();
    }

    function actualizarUrl() {
        if (!productoActual) return;
        const params = new URLSearchParams();
        params.set('producto', productoActual.id);
        if (productoActual.key) params.set('clave', productoActual.key);
        const f = document.getElementById('filtroFrom').value;
        const t = document.getElementById('filtroTo').value;
        const d = document.getElementById('filtroAlmacen').value;
        if (f) params.set('from', f);
        if (t) params.set('to', t);
        if (d) params.set('depot', d);
        history.replaceState({}, '', '?' + params.toString());
    }

    function copiarLinkKardex() {
        navigator.clipboard.writeText(window.location.href);
        Swal.fire({ icon: 'success', title: 'Link copiado', text: 'Comparte este enlace para abrir el reporte con el mismo producto y filtros.', timer: 2000, showConfirmButton: false });
    }

    async function cargarTodo() {
        if (!productoActual) return;
        await Promise.all([cargarAnalisis(), cargarMovimientos()]);
        if (chartClientesProd) cargarClientesProducto();
        // Clientes carga al activar tab (lazy)
    }

    async function cargarAlmacenes() {
        try {
            const r = await fetch('/api/reportes/kardex/almacenes');
            const items = await r.json();
            const sel = document.getElementById('filtroAlmacen');
            items.forEach(a => {
                const opt = document.createElement('option');
                opt.value = a.depotID;
                opt.textContent = a.depotName;
                sel.appendChild(opt);
            });
        } catch (e) { console.warn('almacenes', e); }
    }

    async function cargarAnalisis() {
        try {
            const r = await fetch('/api/reportes/kardex/analisis?productoId=' + productoActual.id + '&diasHistorial=90');
            const a = await r.json();
            document.getElementById('kpiSaldo').textContent = num(a.saldoActual);
            document.getElementById('kpiCobertura').textContent = a.coberturaDias !== null ? a.coberturaDias + 'd' : '∞';
            document.getElementById('kpiRotacion').textContent = num(a.rotacionMensual) + 'x';
            if (a.fechaStockOut) {
                const fso = new Date(a.fechaStockOut);
                document.getElementById('kpiStockOut').textContent = fechaCorta(fso);
                const dias = Math.floor((fso - new Date()) / (1000*60*60*24));
                document.getElementById('kpiStockOutSub').textContent = dias > 0 ? `en ${dias} días` : 'YA AGOTADO';
            } else {
                document.getElementById('kpiStockOut').textContent = '—';
                document.getElementById('kpiStockOutSub').textContent = 'sin salidas recientes';
            }
            renderHeatmap(a.heatmap || []);
        } catch (e) { console.error('analisis', e); }
    }

    function renderHeatmap(dias) {
        const cont = document.getElementById('heatmapContainer');
        if (dias.length === 0) {
            cont.innerHTML = '<div class=""text-muted text-center py-3"">Sin movimientos en el periodo</div>';
            document.getElementById('tblHeatmap').innerHTML = '<tr><td colspan=""4"" class=""text-center text-muted"">—</td></tr>';
            return;
        }
        const maxMovs = Math.max(...dias.map(d => d.movimientos));
        const cuadritos = dias.map(d => {
            const intensidad = Math.min(d.movimientos / maxMovs, 1);
            const color = `rgba(13,110,253,${0.15 + intensidad*0.85})`;
            const f = new Date(d.fecha).toLocaleDateString('es-MX');
            return `<div title=""${f}: ${d.movimientos} movimientos | ↑${num(d.entradas)} | ↓${num(d.salidas)}"" style=""display:inline-block;width:18px;height:18px;background:${color};margin:1px;border-radius:3px;border:1px solid rgba(0,0,0,0.05);cursor:default;""></div>`;
        }).join('');
        cont.innerHTML = `<div style=""line-height:0; min-width: max-content;"">${cuadritos}</div>
            <div class=""d-flex align-items-center gap-2 mt-3 small text-muted"">
                <span>Menos</span>
                <div style=""display:inline-block;width:14px;height:14px;background:rgba(13,110,253,0.15);border-radius:2px;""></div>
                <div style=""display:inline-block;width:14px;height:14px;background:rgba(13,110,253,0.45);border-radius:2px;""></div>
                <div style=""display:inline-block;width:14px;height:14px;background:rgba(13,110,253,0.75);border-radius:2px;""></div>
                <div style=""display:inline-block;width:14px;height:14px;background:rgba(13,110,253,1);border-radius:2px;""></div>
                <span>Más</span>
                <span class=""ms-3""><b>${dias.length}</b> días con actividad</span>
            </div>`;

        document.getElementById('tblHeatmap').innerHTML = dias.slice().reverse().map(d =>
            `<tr><td>${fechaCorta(d.fecha)}</td><td class=""text-end fw-bold"">${d.movimientos}</td><td class=""text-end text-success"">${num(d.entradas)}</td><td class=""text-end text-danger"">${num(d.salidas)}</td></tr>`
        ).join('');
    }

    async function cargarMovimientos() {
        if (!productoActual) return;
        const params = new URLSearchParams();
        params.set('productoId', productoActual.id);
        const f = document.getElementById('filtroFrom').value;
        const t = document.getElementById('filtroTo').value;
        const d = document.getElementById('filtroAlmacen').value;
        if (f) params.set('from', f);
        if (t) params.set('to', t);
        if (d) params.set('depotId', d);

        try {
            const r = await fetch('/api/reportes/kardex/movimientos?' + params.toString());
            const rows = await r.json();
            const tbody = document.getElementById('tblMovimientos');
            if (rows.length === 0) {
                tbody.innerHTML = '<tr><td colspan=""7"" class=""text-center py-3 text-muted"">Sin movimientos en el rango</td></tr>';
            } else {
                tbody.innerHTML = rows.slice().reverse().map(m => {
                    const badge = m.tipoMovimiento === 'Entrada' ? 'bg-success' : 'bg-danger';
                    const cantClass = m.quantity > 0 ? 'text-success' : 'text-danger';
                    const cantStr = (m.quantity > 0 ? '+' : '') + num(m.quantity);
                    return `<tr>
                        <td><small>${fechaCorta(m.dateTransaction)}</small></td>
                        <td><small><code>${esc(m.folio || '')}</code></small></td>
                        <td><small>${esc(m.moduleName || '')}</small></td>
                        <td><small>${esc(m.depotName || '')}</small></td>
                        <td class=""text-end fw-bold ${cantClass}"">${cantStr}</td>
                        <td><span class=""badge ${badge}"">${esc(m.tipoMovimiento)}</span></td>
                        <td class=""text-end"">${num(m.saldo)}</td>
                    </tr>`;
                }).join('');
            }
        } catch (e) { console.error(e); }
    }

    async function cargarClientesProducto() {
        if (!productoActual) return;
        try {
            const r = await fetch('/api/reportes/kardex/clientes?productoId=' + productoActual.id + '&dias=365&top=20');
            const rows = await r.json();
            if (chartClientesProd) chartClientesProd.destroy();
            chartClientesProd = new Chart(document.getElementById('chartClientesProducto'), {
                type: 'bar',
                data: { labels: rows.map(x => x.cliente?.substring(0,22) || ''), datasets: [{ label: 'Importe', data: rows.map(x => x.importe), backgroundColor: 'rgba(255,193,7,.7)' }] },
                options: { indexAxis: 'y', responsive: true, maintainAspectRatio: false, plugins: { legend: { display: false } }, scales: { x: { ticks: { callback: v => money(v) } } } }
            });
            document.getElementById('tblClientesProducto').innerHTML = rows.length === 0
                ? '<tr><td colspan=""5"" class=""text-center text-muted"">Sin clientes registrados</td></tr>'
                : rows.map((c,i) => `<tr><td class=""text-muted"">${i+1}</td><td class=""fw-bold"">${esc(c.cliente)}</td><td class=""text-end"">${num(c.cantidad)}</td><td class=""text-end"">${money(c.importe)}</td><td class=""text-end""><small>${fechaCorta(c.ultimaCompra)}</small></td></tr>`).join('');
        } catch (e) { console.error(e); }
    }

    // Lazy load Clientes al activar tab
    document.querySelectorAll('#tabsKardex a').forEach(t => t.addEventListener('shown.bs.tab', e => {
        if (e.target.getAttribute('href') === '#tabClientes' && !chartClientesProd) cargarClientesProducto();
    }));

    // Cambios de filtros disparan recarga
    ['filtroAlmacen','filtroFrom','filtroTo'].forEach(id => {
        document.getElementById(id).addEventListener('change', () => {
            actualizarUrl();
            if (productoActual) cargarMovimientos();
        });
    });

    // Init: cargar almacenes + checar URL para pre-cargar producto
    async function _initKardex() {
        await cargarAlmacenes();
        const params = new URLSearchParams(window.location.search);
        const pid = params.get('producto');
        if (pid) {
            // Pre-cargar: buscar producto por ID via lookup
            try {
                const r = await fetch('/api/reportes/kardex/buscar-productos?q=' + encodeURIComponent(params.get('clave') || '') + '&max=500');
                const all = await r.json();
                const p = all.find(x => x.productID == pid);
                if (p) {
                    if (params.get('from')) document.getElementById('filtroFrom').value = params.get('from');
                    if (params.get('to'))   document.getElementById('filtroTo').value = params.get('to');
                    if (params.get('depot'))document.getElementById('filtroAlmacen').value = params.get('depot');
                    seleccionarProducto(p.productID, p.productKey, p.productName);
                }
            } catch (e) { console.warn(e); }
        }
    }

    if (document.readyState === 'loading') document.addEventListener('DOMContentLoaded', _initKardex);
    else setTimeout(_initKardex, 100);
</script>

<script src=""https://cdn.jsdelivr.net/npm/sweetalert2@11""></script>
");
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
    }
}
#pragma warning restore 1591
