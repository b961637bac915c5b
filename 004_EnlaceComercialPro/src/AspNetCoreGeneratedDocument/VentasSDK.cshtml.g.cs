#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_VentasSDK), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/VentasSDK.cshtml")]

namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Linq;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    using Microsoft.AspNetCore.Mvc.Razor;
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/VentasSDK.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_EnlaceComercialPro_VentasSDK : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line 2 "C:\IXSALIX\EnlaceSuiteSolution\PruebasFasesVentas\DeployTemp\Views\EnlaceComercialPro\VentasSDK.cshtml"
  
    ViewData["Title"] = "Ventas SDK (BriteVex)";
    ViewData["MenuActivo"] = "VentasSDK";
    Layout = "~/Views/Shared/_Layout.cshtml";

#line default
#line hidden
#nullable disable
            WriteLiteral("\n");
            DefineSection("HeaderActions", async() => {
                WriteLiteral(@"
    <div class=""d-flex align-items-center gap-2"">
        <span class=""badge bg-light text-primary py-1 px-3 shadow-sm rounded-pill fw-bold"" id=""badgeTotal"" style=""font-size: 0.75rem;"">Cargando...</span>
        <button class=""btn btn-outline-light btn-sm rounded-pill px-4 fw-bold border border-light border-opacity-25 d-flex align-items-center gap-1"" onclick=""cargarVentas()"" title=""Actualizar lista"">
            <i class=""fa fa-sync-alt""></i> Actualizar
        </button>
    </div>
");
            }
            );
            WriteLiteral(@"
<div class=""container-fluid py-1 px-3"">

    <!-- ===== TOP FILTERS ===== -->
    <div class=""premium-card p-2 mb-2"">
        <div class=""row g-2 align-items-end"">
            <div class=""col-md-2"">
                <label class=""form-label fw-bold small text-muted text-uppercase mb-1"" style=""font-size: 0.65rem; letter-spacing: 0.5px;"">Desde</label>
                <div class=""input-group input-group-sm"">
                    <span class=""input-group-text bg-light border-0""><i class=""bi bi-calendar-event""></i></span>
                    <input type=""date"" id=""fFrom"" class=""form-control bg-light border-0 fw-bold"" onchange=""cargarVentas()"">
                </div>
            </div>
            <div class=""col-md-2"">
                <label class=""form-label fw-bold small text-muted text-uppercase mb-1"" style=""font-size: 0.65rem; letter-spacing: 0.5px;"">Hasta</label>
                <div class=""input-group input-group-sm"">
                    <span class=""input-group-text bg-light border-0""><i class=""bi bi-calenda");
            WriteLiteral(@"r-check""></i></span>
                    <input type=""date"" id=""fTo"" class=""form-control bg-light border-0 fw-bold"" onchange=""cargarVentas()"">
                </div>
            </div>
            <div class=""col-md-3"">
                <label class=""form-label fw-bold small text-muted text-uppercase mb-1"" style=""font-size: 0.65rem; letter-spacing: 0.5px;"">Cliente</label>
                <div class=""input-group input-group-sm mb-1"">
                    <span class=""input-group-text bg-light border-0""><i class=""bi bi-search""></i></span>
                    <input type=""text"" id=""fClienteBuscar"" class=""form-control bg-light border-0"" placeholder=""Nombre o RFC..."" oninput=""filtrarClienteSelect(this.value)"" autocomplete=""off"">
                </div>
                <select id=""fCliente"" class=""form-select form-select-sm bg-light border-0 fw-bold"" onchange=""cargarVentas()"">
                    <option value="""">-- Todos los clientes --</option>
                </select>
            </div>
            <div class=""col-md-2"">
                <label class=""form-label fw-bold small text-muted text-uppercase mb-1"" style=""font-size: 0.65rem; letter-spacing: 0.5px;"">Folio</label>
                <div class=""input-group input-group-sm"">
                    <span class=""input-group-text bg-light border-0""><i class=""bi bi-hash""></i></span>
                    <input type=""text"" id=""fFolio"" class=""form-control bg-light border-0 fw-bold"" placeholder=""ej: ppru0002"" onkeyup=""if(event.key==='Enter') cargarVentas()"">
                </div>
            </div>
            <div class=""col-md-3 d-flex gap-2"">
                <button class=""btn btn-primary btn-sm w-100 rounded-pill fw-bold shadow-sm"" onclick=""cargarVentas()"">
                    <i class=""bi bi-funnel me-1""></i>Filtrar
                </button>
                <button class=""btn btn-outline-secondary btn-sm rounded-pill"" onclick=""limpiarFiltros()"" title=""Limpiar filtros"">
                    <i class=""bi bi-x-circle""></i>
                </button>
            </div>
        </div>
    </div>

    <!-- ===== TABLE ===== -->
    <div class=""card shadow-sm border-0 overflow-hidden"">
        <div class=""table-responsive"" id=""scrollVentas"" style=""overflow-x: auto;"">
            <table class=""table table-sm table-hover align-middle mb-0 tabla-grid"" id=""tblVentas"" style=""white-space: nowrap;"">
                <thead class=""table-light"">
                    <tr>
                        <th>Folio</th>
                        <th>Fecha</th>
                        <th>Cliente</th>
                        <th>RFC</th>
                        <th>Almacén</th>
                        <th>Vendedor</th>
                        <th class=""text-end"">Subtotal</th>
                        <th class=""text-end"">IVA</th>
                        <th class=""text-end"">Total</th>
                        <th class=""text-center"">Estatus</th>
                        <th class=""text-center"">Acciones</th");
            WriteLiteral(@">
                    </tr>
                </thead>
                <tbody id=""tbodyVentas"">
                    <tr>
                        <td colspan=""11"" class=""text-center p-5"">
                            <div class=""spinner-border text-primary"" role=""status""></div>
                            <p class=""mt-2 text-muted fw-bold"">Sincronizando con Bridge SDK...</p>
                        </td>
                    </tr>
                </tbody>
            </table>
        </div>
    </div>

    <!-- PAGINACION -->
    <nav class=""mt-3"">
        <ul class=""pagination pagination-sm justify-content-center"" id=""pagVentas""></ul>
    </nav>

</div>

<!-- MODAL DETALLE -->
<div class=""modal fade"" id=""mdDetalle"" tabindex=""-1"">
    <div class=""modal-dialog modal-xl"">
        <div class=""modal-content"">
            <div class=""modal-header bg-primary text-white"">
                <h5 class=""modal-title""><i class=""bi bi-receipt me-2""></i><span id=""mdTitulo"">Venta</span></h5>
                <button type=""button"" c");
            WriteLiteral("lass=\"btn-close btn-close-white\" data-bs-dismiss=\"modal\"></button>\n            </div>\n            <div class=\"modal-body\" id=\"mdBody\">\n                <div class=\"text-center py-5\"><div class=\"spinner-border text-primary\"></div></div>\n            </div>\n            <div class=\"modal-footer\">\n                <button type=\"button\" class=\"btn btn-outline-secondary\" data-bs-dismiss=\"modal\">Cerrar</button>\n                <button type=\"button\" class=\"btn btn-primary\" id=\"mdBtnPdf\"><i class=\"bi bi-file-earmark-pdf me-1\"></i>Ver PDF</button>\n            </div>\n        </div>\n    </div>\n</div>\n\n");
            DefineSection("Scripts", async() => {
                WriteLiteral(@"
<script>
    let pagActual = 1;
    const TAM = 50;
    let clientesCache = [];

    document.addEventListener('DOMContentLoaded', () => {
        // Default: ultimo mes
        const hoy = new Date(); const hace30 = new Date(); hace30.setDate(hoy.getDate()-30);
        document.getElementById('fFrom').value = hace30.toISOString().slice(0,10);
        document.getElementById('fTo').value   = hoy.toISOString().slice(0,10);
        cargarClientes().then(() => cargarVentas());
    });

    async function cargarClientes() {
        try {
            const r = await fetch('/api/ventas-sdk/clientes-filter');
            const data = await r.json();
            clientesCache = Array.isArray(data) ? data : [];
            const sel = document.getElementById('fCliente');
            sel.innerHTML = '<option value="""">-- Todos los clientes --</option>' +
                clientesCache.map(c => `<option value=""${c.id}"">${escapeHtml(c.nombre)} (${escapeHtml(c.rfc || '')})</option>`).join('');
        } catch (e) { console");
                WriteLiteral(@".error('clientes', e); }
    }

    function filtrarClienteSelect(q) {
        const sel = document.getElementById('fCliente');
        const ql = (q || '').toLowerCase().trim();
        for (const opt of sel.options) {
            if (!opt.value) { opt.style.display = ''; continue; }
            opt.style.display = (opt.textContent.toLowerCase().includes(ql)) ? '' : 'none';
        }
    }

    function limpiarFiltros() {
        document.getElementById('fFrom').value = '';
        document.getElementById('fTo').value = '';
        document.getElementById('fCliente').value = '';
        document.getElementById('fClienteBuscar').value = '';
        document.getElementById('fFolio').value = '';
        filtrarClienteSelect('');
        cargarVentas();
    }

    async function cargarVentas(p) {
        pagActual = (typeof p === 'number') ? p : 1;
        const tbody = document.getElementById('tbodyVentas');
        tbody.innerHTML = '<tr><td colspan=""11"" class=""text-center text-muted py-4""><div class=""spinner-bor");
                WriteLiteral(@"der spinner-border-sm me-2""></div>Cargando...</td></tr>';
        const params = new URLSearchParams({
            page: pagActual, size: TAM,
            from: document.getElementById('fFrom').value || '',
            to:   document.getElementById('fTo').value   || '',
            clienteId: document.getElementById('fCliente').value || '0',
            folio: document.getElementById('fFolio').value || ''
        });
        try {
            const r = await fetch('/api/ventas-sdk/listar?' + params);
            const data = await r.json();
            if (!data.ok) { tbody.innerHTML = `<tr><td colspan=""11"" class=""text-danger text-center py-4"">${escapeHtml(data.error || 'error')}</td></tr>`; return; }
            renderTabla(data.items);
            renderPaginacion(data.total, data.page, data.size);
            document.getElementById('badgeTotal').textContent = `${data.total} venta${data.total!==1?'s':''} encontrado${data.total!==1?'s':''}`;
        } catch (e) {
            tbody.innerHTML = `<tr><td colsp");
                WriteLiteral(@"an=""11"" class=""text-danger text-center py-4"">Error: ${escapeHtml(e.message)}</td></tr>`;
        }
    }

    function renderTabla(items) {
        const tbody = document.getElementById('tbodyVentas');
        if (!items || items.length === 0) {
            tbody.innerHTML = '<tr><td colspan=""11"" class=""text-center text-muted py-4""><i class=""bi bi-inbox me-2""></i>Sin ventas en el rango seleccionado.</td></tr>';
            return;
        }
        const fmt = n => Number(n||0).toLocaleString('es-MX', {minimumFractionDigits:2, maximumFractionDigits:2});
        tbody.innerHTML = items.map(p => `
            <tr>
                <td class=""fw-bold text-primary"">${escapeHtml(p.docFolio || p.DocFolio || '')}</td>
                <td>${escapeHtml(p.dateDocument || p.DateDocument || '')}</td>
                <td>${escapeHtml(p.businessEntityName || p.BusinessEntityName || '')}</td>
                <td><small class=""text-muted"">${escapeHtml(p.rFC_Cliente || p.RFC_Cliente || '')}</small></td>
                <td>${e");
                WriteLiteral(@"scapeHtml(p.depotName || p.DepotName || '')}</td>
                <td>${escapeHtml(p.salesRep || p.SalesRep || '—')}</td>
                <td class=""text-end"">$${fmt(p.subTotal ?? p.SubTotal)}</td>
                <td class=""text-end"">$${fmt(p.totalTax ?? p.TotalTax)}</td>
                <td class=""text-end fw-bold"">$${fmt(p.total ?? p.Total)}</td>
                <td class=""text-center"">${estatusBadge(p)}</td>
                <td class=""text-center"">
                    <button class=""btn btn-sm btn-outline-primary"" onclick=""verDetalle(${p.documentID ?? p.DocumentID}, ${escapeHtml(JSON.stringify(String(p.docFolio || p.DocFolio || '')))})"" title=""Detalle""><i class=""bi bi-eye""></i></button>
                    <a class=""btn btn-sm btn-outline-danger"" href=""/api/ventas-sdk/pdf/${p.documentID ?? p.DocumentID}"" target=""_blank"" title=""Imprimir PDF""><i class=""bi bi-file-earmark-pdf""></i></a>
                </td>
            </tr>
        `).join('');
    }

    function estatusBadge(p) {
        const inv = p.invoiced ?? p.Invoiced ??");
                WriteLiteral(@" 0;
        const val = p.validated ?? p.Validated ?? 0;
        if (inv) return '<span class=""badge bg-success"">Facturada</span>';
        if (val) return '<span class=""badge bg-info"">Validada</span>';
        return '<span class=""badge bg-secondary"">Activa</span>';
    }

    function renderPaginacion(total, page, size) {
        const totalPag = Math.max(1, Math.ceil(total / size));
        const ul = document.getElementById('pagVentas');
        if (totalPag <= 1) { ul.innerHTML = ''; return; }
        let html = '';
        html += `<li class=""page-item ${page<=1?'disabled':''}""><a class=""page-link"" href=""#"" onclick=""cargarVentas(${page-1});return false;"">«</a></li>`;
        const start = Math.max(1, page - 2);
        const end = Math.min(totalPag, page + 2);
        for (let i = start; i <= end; i++) {
            html += `<li class=""page-item ${i===page?'active':''}""><a class=""page-link"" href=""#"" onclick=""cargarVentas(${i});return false;"">${i}</a></li>`;
        }
        html += `<li class=""page-ite");
                WriteLiteral(@"m ${page>=totalPag?'disabled':''}""><a class=""page-link"" href=""#"" onclick=""cargarVentas(${page+1});return false;"">»</a></li>`;
        ul.innerHTML = html;
    }

    async function verDetalle(id, folio) {
        document.getElementById('mdTitulo').textContent = 'Venta ' + folio;
        document.getElementById('mdBtnPdf').onclick = () => window.open(`/api/ventas-sdk/pdf/${id}`, '_blank');
        const body = document.getElementById('mdBody');
        body.innerHTML = '<div class=""text-center py-5""><div class=""spinner-border text-primary""></div></div>';
        new bootstrap.Modal(document.getElementById('mdDetalle')).show();
        try {
            const r = await fetch(`/api/ventas-sdk/detalle/${id}`);
            const d = await r.json();
            if (!d.ok) { body.innerHTML = `<div class=""alert alert-danger"">${escapeHtml(d.error||'error')}</div>`; return; }
            const h = d.header;
            const fmt = n => Number(n||0).toLocaleString('es-MX', {minimumFractionDigits:2, maximumFractionDigit");
                WriteLiteral(@"s:2});
            body.innerHTML = `
                <div class=""row mb-3"">
                    <div class=""col-md-6"">
                        <h6 class=""text-muted mb-2""><i class=""bi bi-person-circle me-1""></i>Cliente</h6>
                        <div class=""fw-bold"">${escapeHtml(h.businessEntityName || h.BusinessEntityName || '')}</div>
                        <div><small class=""text-muted"">RFC: ${escapeHtml(h.rFC_Cliente || h.RFC_Cliente || '—')}</small></div>
                        <div><small class=""text-muted"">Teléfono: ${escapeHtml(h.businessEntityPhone || h.BusinessEntityPhone || '—')}</small></div>
                        <div><small class=""text-muted"">Email: ${escapeHtml(h.businessEntityEmail || h.BusinessEntityEmail || '—')}</small></div>
                    </div>
                    <div class=""col-md-6"">
                        <h6 class=""text-muted mb-2""><i class=""bi bi-info-circle me-1""></i>Documento</h6>
                        <div>Fecha: <strong>${escapeHtml(h.dateDocument || h.DateDocume");
                WriteLiteral(@"nt || '')}</strong></div>
                        <div>Almacén: <strong>${escapeHtml(h.depotName || h.DepotName || '')}</strong></div>
                        <div>Vendedor: <strong>${escapeHtml(h.salesRep || h.SalesRep || '—')}</strong></div>
                        <div>Condición: <strong>${escapeHtml(h.paymentTermName || h.PaymentTermName || '—')}</strong></div>
                    </div>
                </div>
                <table class=""table table-sm table-bordered"">
                    <thead class=""table-light"">
                        <tr><th>#</th><th>Código</th><th>Descripción</th><th class=""text-end"">Cant</th><th class=""text-end"">P. Unit</th><th class=""text-end"">Importe</th></tr>
                    </thead>
                    <tbody>
                        ${(d.items || []).map(it => `
                            <tr>
                                <td>${it.lineNumber ?? it.LineNumber ?? ''}</td>
                                <td><code>${escapeHtml(it.productKey || it.ProductKey || '')}</c");
                WriteLiteral(@"ode></td>
                                <td>${escapeHtml(it.description || it.Description || '')}</td>
                                <td class=""text-end"">${fmt(it.quantity ?? it.Quantity)}</td>
                                <td class=""text-end"">$${fmt(it.unitPrice ?? it.UnitPrice)}</td>
                                <td class=""text-end"">$${fmt(it.totalItem ?? it.TotalItem)}</td>
                            </tr>`).join('')}
                    </tbody>
                    <tfoot class=""table-light"">
                        <tr><th colspan=""5"" class=""text-end"">Subtotal</th><th class=""text-end"">$${fmt(h.subTotal ?? h.SubTotal)}</th></tr>
                        <tr><th colspan=""5"" class=""text-end"">IVA</th><th class=""text-end"">$${fmt(h.totalTax ?? h.TotalTax)}</th></tr>
                        <tr class=""table-primary""><th colspan=""5"" class=""text-end"">TOTAL</th><th class=""text-end"">$${fmt(h.total ?? h.Total)}</th></tr>
                    </tfoot>
                </table>
                ${(h.comments ||");
                WriteLiteral(" h.Comments) ? `<div class=\"mt-2\"><strong>Comentarios:</strong> ${escapeHtml(h.comments || h.Comments)}</div>` : ''}\n            `;\n        } catch (e) {\n            body.innerHTML = `<div class=\"alert alert-danger\">Error: ${escapeHtml(e.message)}</div>`;\n        }\n    }\n\n    function escapeHtml(s) {\n        return String(s ?? \'\').replace(/[&<>\"\']/g, c => ({\'&\':\'&amp;\',\'<\':\'&lt;\',\'>\':\'&gt;\',\'\"\':\'&quot;\',"
                    + "\"\'\":\'&#39;\'}[c]));\n    }\n</script>\n");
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
    }
}
#pragma warning restore 1591
