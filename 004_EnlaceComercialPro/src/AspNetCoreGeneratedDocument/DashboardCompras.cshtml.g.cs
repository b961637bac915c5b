#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_DashboardCompras), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/DashboardCompras.cshtml")]

namespace AspNetCoreGeneratedDocument
{
    #line default
    using System;
    using System.Net.Mail;
    using System.Net.Mime;
    using System.Security.Claims;
    using System.Text.Encodings.Web;
    using System.Threading.Tasks;
    using System.ComponentModel;
    using System.Linq.Expressions;
    using System.Net.Http;
    using Microsoft.AspNetCore.Builder;
    using Microsoft.AspNetCore.Hosting;
    using Microsoft.AspNetCore.Http;
    using Microsoft.AspNetCore.Razor;
    using Microsoft.AspNetCore.Routing;
    using Microsoft.AspNetCore.Authentication;
    using Microsoft.AspNetCore.Authentication.Cookies;
    using Microsoft.AspNetCore.Authorization;
    using Microsoft.AspNetCore.Authorization.Policy;
    using Microsoft.AspNetCore.Cors;
    using Microsoft.AspNetCore.HttpOverrides;
    using Microsoft.AspNetCore.ResponseCaching;
    using Microsoft.AspNetCore.RateLimiting;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Abstractions;
    using Microsoft.AspNetCore.Mvc.Diagnostics;
    using Microsoft.AspNetCore.Mvc.Filters;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    using Microsoft.AspNetCore.Mvc.Razor;
    using Microsoft.AspNetCore.Mvc.Razor.TagHelpers;
    #line default
    #line hidden
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/DashboardCompras.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable restore
    internal sealed class Views_EnlaceComercialPro_DashboardCompras : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    #nullable disable
    {
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line (1,2)-(4,2) 1 "C:\EnlaceComercialPro\Views\EnlaceComercialPro\DashboardCompras.cshtml"

    Layout = "~/Views/Shared/_Layout.cshtml";
    ViewData["Title"] = "Módulo de Compras (Laboratorio)";
    ViewData["MenuActivo"] = "Compras";

#line default
#line hidden
#nullable disable
            WriteLiteral("\n");
#nullable restore
#line (6,1)-(306,2) 1 "C:\EnlaceComercialPro\Views\EnlaceComercialPro\DashboardCompras.cshtml"
DefineSection("Styles", async() => {
        WriteLiteral(@"
    <style>
        .dropzone {
            border: 2px dashed var(--p-primary);
            border-radius: 1rem;
            background: rgba(59, 130, 246, 0.02);
            padding: 3rem;
            text-align: center;
            transition: all 0.3s ease;
            cursor: pointer;
        }
        .dropzone.dragover {
            background: rgba(59, 130, 246, 0.1);
            border-style: solid;
        }
        .table-compras th { font-weight: 800; font-size: 0.75rem; color: #64748b; text-transform: uppercase; }
        .table-compras td { font-size: 0.85rem; vertical-align: middle; }
    </style>
");
    }
);
#line default
#line hidden
#nullable disable
            WriteLiteral(@"
<div class=""container-fluid py-4"">
    <div class=""d-flex justify-content-between align-items-center mb-4"">
        <div>
            <h3 class=""fw-800 text-dark mb-0"">Panel de Compras <span class=""badge bg-warning text-dark align-top fs-7"">Modo de Prueba</span></h3>
            <p class=""text-muted small"">Carga tus XML (CFDI) para registrar compras e inventario al instante sin alterar el tablero de ventas.</p>
        </div>
    </div>

    <div class=""row g-4"">
        <!-- ZONA DE CARGA XML -->
        <div class=""col-lg-4"">
            <div class=""card border-0 shadow-sm rounded-4 h-100"">
                <div class=""card-body p-4"">
                    <h6 class=""fw-800 mb-3""><i class=""fa fa-file-invoice me-2 text-primary""></i>Nueva Compra</h6>
                    
                    <div id=""dropzone"" class=""dropzone mb-3"" onclick=""document.getElementById('fileXml').click()"">
                        <i class=""fa fa-cloud-upload-alt text-primary mb-2"" style=""font-size: 2.5rem;""></i>
                        <h6 class=""fw-bold text-dark mt-2"">Sube tu factura XML</h6>
                        <p class=""small text-muted mb-0"">Puedes arrastrar también el PDF a la vez.</p>
                        <input type=""file"" id=""fileArchivos"" accept="".xml,.pdf"" multiple class=""d-none"" onchange=""procesarArchivos(this.files)"">
                    </div>

                    <div id=""loading"" class=""text-center d-none py-4"">
                        <div class=""spinner-border text-primary"" role=""status""></div>
                        <p class=""small text-muted mt-2 fw-bold"">Analizando factura...</p>
                    </div>

                </div>
            </div>
        </div>

        <!-- PREVISUALIZACION -->
        <div class=""col-lg-8"">
            <div class=""card border-0 shadow-sm rounded-4 h-100"" id=""cardPreview"" style=""display:none;"">
                <div class=""card-header bg-white border-bottom-0 pt-4 px-4 pb-0 d-flex justify-content-between align-items-center"">
                    <h5 class=""fw-800 text-primary""><i class=""fa fa-eye me-2""></i>Revisión de Orden</h5>
                    <button class=""btn btn-sm btn-outline-danger px-3 rounded-pill fw-bold"" onclick=""cancelarCompra()"">Cancelar</button>
                </div>
                <div class=""card-body p-4"">
                    
                    <div class=""row g-3 mb-4"">
                        <div class=""col-md-6"">
                            <label class=""small fw-bold text-muted uppercase"">Proveedor</label>
                            <div class=""fw-bold fs-6 text-dark"" id=""pv-proveedor"">PROVEEDOR DE EJEMPLO</div>
                            <div class=""small fw-bold text-primary"" id=""pv-rfc"">RFC: EJE010101AB1</div>
                        </div>
                        <div class=""col-md-6 text-md-end"">
                            <label class=""small fw-bold text-muted uppercase"">Folio Fiscal (UUID)</label>
                            <div class=""small fw-bold text-secondary"" id=""pv-uuid"" style=""font-family: monospace;"">A1B2-C3D4...</div>
                            <div class=""mt-1 small fw-bold text-dark"">Folio Int: <span id=""pv-folio"" class=""text-primary""></span> | Fecha: <span id=""pv-fecha""></span></div>
                            <div class=""mt-2"" id=""badge-pdf""></div>
                        </div>
                    </div>

                    <div class=""row g-3 mb-4 mt-1 border-top pt-3"">
                        <div class=""col-md-6 border-end"">
                            <label class=""small fw-bold text-muted uppercase"">Condición de Pago (S.A.T.)</label>
                            <div class=""mt-1"" id=""pv-badge-credito""></div>
                            <div class=""mt-2 small text-muted"" style=""font-size:0.75rem;"" id=""pv-condiciones""></div>
                        </div>
                        <div class=""col-md-6 text-md-end ps-md-4"">
                            <label class=""small fw-bold text-muted uppercase"">Días de Crédito Plazo</label>
                            <div class=""d-flex justify-content-end align-items-center mt-1"">
                                <input type=""number"" class=""form-control form-control-sm text-center fw-bold text-primary w-25 shadow-sm"" id=""pv-dias"" value=""0"" min=""0"" oninput=""calcularVencimiento()"">
                                <span class=""ms-2 small fw-bold text-secondary"">días</span>
                            </div>
                            <div class=""mt-2 small fw-bold text-dark"">
                                Vencimiento: <span id=""pv-fechavencimiento"" class=""text-danger"">Calculando...</span>
                            </div>
                        </div>
                    </div>

                    <h6 class=""fw-bold small text-muted uppercase mb-3 border-bottom pb-2"">Artículos (Partidas Mapeadas)</h6>
                    <div class=""table-responsive"" style=""max-height: 250px;"">
                        <table class=""table table-sm table-hover table-compras"">
                            <thead class=""bg-light sticky-top"">
                                <tr>
                                    <th>C. Prod/Serv</th>
                                    <th>Descripción</th>
                                    <th class=""text-center"">Cant.</th>
                                    <th class=""text-end"">P.U.</th>
                                    <th class=""text-end"">Importe</th>
                                </tr>
                            </thead>
                            <tbody id=""pv-partidas"">
                            </tbody>
                        </table>
                    </div>

                    <div class=""d-flex justify-content-end align-items-end flex-column mt-3 border-top pt-3"">
                        <div class=""d-flex justify-content-between"" style=""width: 250px;"">
                            <span class=""text-muted fw-bold small"">SUBTOTAL</span>
                            <span class=""fw-bold font-monospace"" id=""pv-subtotal"">$0.00</span>
                        </div>
                        <div class=""d-flex justify-content-between mt-1"" style=""width: 250px;"">
                            <span class=""text-muted fw-bold small"">IMPUESTOS</span>
                            <span class=""fw-bold font-monospace"" id=""pv-impuestos"">$0.00</span>
                        </div>
                        <div class=""d-flex justify-content-between mt-1"" style=""width: 250px;"">
                            <span class=""text-primary fw-800 fs-5"">TOTAL <span id=""pv-moneda"" class=""small fw-bold"">MXN</span></span>
                            <span class=""fw-800 fs-5 text-primary font-monospace"" id=""pv-total"">$0.00</span>
                        </div>
                    </div>

                    <div class=""text-end mt-4"">
                        <button class=""btn btn-primary px-5 rounded-pill fw-800 shadow-sm"" id=""btnGuardar"" onclick=""guardarCompraBD()"">
                            <i class=""fa fa-save me-2""></i>Registrar Compra
                        </button>
                    </div>

                </div>
            </div>

            <!-- Empty state -->
            <div class=""card border-0 shadow-sm rounded-4 h-100 d-flex justify-content-center align-items-center bg-light bg-opacity-50"" id=""cardEmpty"">
                <div class=""text-center p-5 text-muted"">
                    <i class=""fa fa-receipt mb-3 opacity-25"" style=""font-size: 4rem;""></i>
                    <h5 class=""fw-800"">Esperando archivo</h5>
                    <p class=""small"">Sube tu primer XML en el panel izquierdo.</p>
                </div>
            </div>
        </div>
    </div> <!-- Row -->

    <!-- HISTORIAL DE COMPRAS -->
    <div class=""card border-0 shadow-sm rounded-4 mt-4"">
        <div class=""card-header bg-white border-bottom-0 py-4 px-4"">
            <h5 class=""fw-800 text-dark mb-0""><i class=""fa fa-history me-2 text-primary""></i>Historial de Recepciones</h5>
        </div>
        <div class=""card-body p-0 px-2 pb-3"">
            <div class=""table-responsive"">
                <table class=""table table-hover table-compras align-middle mb-0"">
                    <thead class=""bg-light"">
                        <tr>
                            <th class=""ps-4"">ID</th>
                            <th>CREADA</th>
                            <th>PROVEEDOR</th>
                            <th>RFC</th>
                            <th>UUID / FOLIO</th>
                            <th class=""text-end"">TOTAL</th>
                            <th class=""text-center"">ESTATUS / PDF</th>
                        </tr>
                    </thead>
                    <tbody id=""historial-compras"">
                        <tr><td colspan=""7"" class=""text-center py-4 text-muted""><div class=""spinner-border spinner-border-sm text-primary""></div> Cargando historial...</td></tr>
                    </tbody>
                </table>
            </div>
        </div>
    </div>
</div>

");
#nullable restore
#line (308,1)-(471,2) 1 "C:\EnlaceComercialPro\Views\EnlaceComercialPro\DashboardCompras.cshtml"
DefineSection("Scripts", async() => {
        WriteLiteral(@"
    <script>
        let compraActual = null; 
        let pdfTemporal = null; 

        function escaparHtml(valor) {
            return String(valor ?? '').replace(/[&<>""']/g, ch => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '""': '&quot;', ""'"": '&#39;' }[ch]));
        }

        const dropzone = document.getElementById('dropzone');
        dropzone.addEventListener('dragover', (e) => { e.preventDefault(); dropzone.classList.add('dragover'); });
        dropzone.addEventListener('dragleave', () => dropzone.classList.remove('dragover'));
        dropzone.addEventListener('drop', (e) => {
            e.preventDefault();
            dropzone.classList.remove('dragover');
            if(e.dataTransfer.files.length) procesarArchivos(e.dataTransfer.files);
        });

        document.getElementById('dropzone').onclick = () => document.getElementById('fileArchivos').click();

        async function procesarArchivos(files) {
            let xmlFile = null;
            pdfTemporal = null;
            
            for(let i=0; i<files.length; i++) {
                const f = files[i];
                if(f.type === 'text/xml' || f.name.toLowerCase().endsWith('.xml')) xmlFile = f;
                else if(f.type === 'application/pdf' || f.name.toLowerCase().endsWith('.pdf')) pdfTemporal = f;
            }

            if(!xmlFile) {
                alert('Por favor, selecciona al menos un archivo XML válido.');
                return;
            }

            document.getElementById('cardPreview').style.display = 'none';
            document.getElementById('cardEmpty').style.display = 'none';
            document.getElementById('loading').classList.remove('d-none');
            dropzone.classList.add('d-none');

            const formData = new FormData();
            formData.append('archivo', xmlFile);

            try {
                const res = await fetch('/api/Compras/leer-xml', { method: 'POST', body: formData });
                const data = await res.json();

                if(!res.ok) throw new Error(data.error || 'Error al procesar el XML');
                
                compraActual = data;
                renderPreview(data);
            } catch (err) {
                alert(err.message);
                cancelarCompra();
            } finally {
                document.getElementById('loading').classList.add('d-none');
            }
        }

        function renderPreview(data) {
            document.getElementById('cardEmpty').style.display = 'none';
            document.getElementById('cardPreview').style.display = 'block';

            document.getElementById('pv-proveedor').innerText = data.proveedorNombre || 'DESCONOCIDO';
            document.getElementById('pv-rfc').innerText = `RFC: ${data.proveedorRFC || 'N/A'}`;
            document.getElementById('pv-uuid').innerText = data.uuid || 'N/A';
            document.getElementById('pv-folio').innerText = data.folio || 'N/A';
            document.getElementById('pv-fecha').innerText = data.fechaFactura ? new Date(data.fechaFactura).toLocaleDateString() : 'N/A';
            
            // Crédito vs Contado
            const isCredito = (data.metodoPago === 'PPD');
            document.getElementById('pv-badge-credito').innerHTML = isCredito 
                ? '<span class=""badge bg-warning text-dark px-3 fw-bold""><i class=""fa fa-hand-holding-usd me-1""></i> A CRÉDITO (PPD)</span>'
                : '<span class=""badge bg-success text-white px-3 fw-bold""><i class=""fa fa-check-circle me-1""></i> DE CONTADO (PUE)</span>';
            document.getElementById('pv-condiciones').innerText = data.condicionesDePago || 'Sin condiciones en XML';
            
            document.getElementById('pv-dias').value = data.diasCredito || 0;
            calcularVencimiento();

            const badgePdf = document.getElementById('badge-pdf');
            if(pdfTemporal) {
                badgePdf.innerHTML = '<span class=""badge bg-danger bg-opacity-10 text-danger fw-bold px-3""><i class=""fa fa-file-pdf me-1""></i> PDF Adjunto Listo</span>';
            } else {
                badgePdf.innerHTML = '<span class=""badge bg-warning bg-opacity-10 text-dark fw-bold px-3""><i class=""fa fa-exclamation-triangle me-1""></i> Sin archivo PDF</span>';
            }

            const formatter = new Intl.NumberFormat('es-MX', { style: 'currency', currency: 'MXN' });
            document.getElementById('pv-subtotal').innerText = formatter.format(data.subtotal || 0);
            document.getElementById('pv-total').innerText = formatter.format(data.total || 0);
            document.getElementById('pv-impuestos').innerText = formatter.format(data.totalImpuestos || 0);
            document.getElementById('pv-moneda').innerText = data.moneda || 'MXN';

            const tbody = document.getElementById('pv-partidas');
            tbody.innerHTML = '';
            
            data.partidas.forEach(p => {
                tbody.innerHTML += `
                    <tr>
                        <td class=""text-secondary fw-bold small"">${escaparHtml(p.claveProdServ || '')}</td>
                        <td class=""fw-bold"">${escaparHtml(p.descripcion || '')}</td>
                        <td class=""text-center"">${escaparHtml(p.cantidad || 0)}</td>
                        <td class=""text-end font-monospace text-muted"">${formatter.format(p.valorUnitario || 0)}</td>
                        <td class=""text-end font-monospace fw-bold"">${formatter.format(p.importe || 0)}</td>
                    </tr>
                `;
            });
        }

        function calcularVencimiento() {
            if(!compraActual || !compraActual.fechaFactura) return;
            let dias = parseInt(document.getElementById('pv-dias').value) || 0;
            let fecha = new Date(compraActual.fechaFactura);
            fecha.setDate(fecha.getDate() + dias);
            document.getElementById('pv-fechavencimiento').innerText = fecha.toLocaleDateString();
            
            // Actualizar el DTO en memoria
            compraActual.diasCredito = dias;
            // Para el backend de .NET mandarlo en ISO
            compraActual.fechaVencimiento = fecha.toISOString();
        }

        function cancelarCompra() {
            compraActual = null;
            pdfTemporal = null;
            document.getElementById('cardPreview').style.display = 'none';
            document.getElementById('cardEmpty').style.display = 'flex';
            document.getElementById('fileArchivos').value = '';
            dropzone.classList.remove('d-none');
        }

        async function guardarCompraBD() {
            if(!compraActual) return;
            const btn = document.getElementById('btnGuardar');
            btn.disabled = true;
            btn.innerHTML = '<i class=""fa fa-spinner fa-spin me-2""></i>Guardando...';

            try {
                const formData = new FormData();
                formData.append(""compraJson"", JSON.stringify(compraActual));
                if (pdfTemporal) formData.append(""pdfFile"", pdfTemporal);

                const res = await fetch('/api/Compras/guardar-con-pdf', {
                    method: 'POST',
                    body: formData
                });
                const data = await res.json();

                if(!res.ok) throw new Error(data.error || 'Error guardando modelo SQL.');

                const myModal = new bootstrap.Modal(document.getElementById('modalSuccessCompra'));
                myModal.show();
                
                cancelarCompra();
                cargarHistorial();

            } catch(e) {
                alert(e.message);
            } finally {
                btn.disabled = false;
                btn.innerHTML = '<i class=""fa fa-save me-2""></i>Registrar Compra';
            }
        }

        async function cargarHistorial() {
            try {
                const res = await fetch('/api/Compras/lista-compras');
                const data = await res.json();
                const tbody = document.getElementById('historial-compras');
                
                if(!data.length) {
                    tbody.innerHTML = '<tr><td colspan=""7"" class=""text-center py-4 text-muted border-0"">No hay compras registradas en el sistema aún.</td></tr>';
                    return;
                }

                tbody.innerHTML = data.map(c => {
                    const btnPdf = c.RutaPDF ? `<a href=""/api/Compras/ver-pdf/${c.IdCompra}"" target=""_blank"" class=""btn btn-sm btn-outline-secondary ms-1"" title=""Ver PDF""><i class=""fa fa-file-pdf text-danger""></i></a>` : '';
                    let vencimientoHtml = '';
                    if(c.DiasCredito > 0 && c.FechaVencimiento) {
                        vencimientoHtml = `<br><span class=""text-danger"" style=""font-size:0.7rem;"">Vence: ${new Date(c.FechaVencimiento).toLocaleDateString()}</span>`;
                    }
                    return `
                    <tr>
                        <td class=""ps-4 fw-800 text-primary"">CMP-${String(c.IdCompra).padStart(5, '0')}</td>
                        <td class=""small fw-bold text-muted text-center"">${new Date(c.FechaRegistro).toLocaleDateString()}${vencimientoHtml}</td>
                        <td class=""fw-bold text-dark"">${escaparHtml(c.ProveedorNombre || 'Proveedor sin título')}</td>
                        <td class=""small text-secondary fw-bold"">${escaparHtml(c.ProveedorRFC)}</td>
                        <td class=""small font-monospace text-muted"">Folio: ${escaparHtml(c.Folio || 'N/A')}<br><span class=""opacity-50"">${escaparHtml((c.UUID || '').substring(0,8))}...</span></td>
                        <td class=""text-end fw-800 text-dark"">${new Intl.NumberFormat('es-MX', { style: 'currency', currency: c.Moneda || 'MXN' }).format(c.Total)}</td>
                        <td class=""text-center text-nowrap"">
                            <span class=""badge bg-success bg-opacity-10 text-success fw-bold p-2"">${escaparHtml(c.Estatus)}</span>
                            ${btnPdf}
                            <button class=""btn btn-sm btn-outline-danger ms-1"" onclick=""eliminarCompra(${c.IdCompra})"" title=""Eliminar para Corregir""><i class=""fa fa-trash""></i></button>
                        </td>
                    </tr>
                `}).join('');
            } catch(e) {
                console.error(""Error cargando compras:"", e);
            }
        }

        async function eliminarCompra(id) {
            if(!confirm(`¿Estás seguro de ELIMINAR la compra CMP-${String(id).padStart(5, '0')} permanentemente? Este proceso eliminará el XML y el PDF del sistema.`)) return;
            try {
                const res = await fetch(`/api/Compras/eliminar/${id}`, { method: 'DELETE' });
                const data = await res.json();
                if(!res.ok) throw new Error(data.error);
                cargarHistorial(); // Refrescar
            } catch(e) {
                alert(""Error: "" + e.message);
            }
        }

        document.addEventListener(""DOMContentLoaded"", cargarHistorial);

    </script>
");
    }
);
#line default
#line hidden
#nullable disable
            WriteLiteral(@"
<!-- Modal de Exito -->
<div class=""modal fade"" id=""modalSuccessCompra"" tabindex=""-1"" aria-hidden=""true"">
    <div class=""modal-dialog modal-dialog-centered modal-sm"">
        <div class=""modal-content border-0 rounded-4 shadow"">
            <div class=""modal-body p-4 text-center"">
                <div class=""mb-3"">
                    <i class=""fa fa-check-circle text-success"" style=""font-size: 4rem;""></i>
                </div>
                <h5 class=""fw-800 text-dark mb-2"">¡Compra Registrada!</h5>
                <p class=""text-muted small mb-4"">El XML se procesó, el proveedor se auto-matriculó (si era necesario) y la compra ingresó al historial.</p>
                <button type=""button"" class=""btn btn-success px-4 rounded-pill fw-bold w-100"" data-bs-dismiss=""modal"">Aceptar</button>
            </div>
        </div>
    </div>
</div>
");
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
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
