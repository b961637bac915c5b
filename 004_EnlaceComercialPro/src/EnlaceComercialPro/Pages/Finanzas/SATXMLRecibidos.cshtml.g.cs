#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(EnlaceComercialPro.Pages.Finanzas.Pages_Finanzas_SATXMLRecibidos), @"mvc.1.0.razor-page", @"/Pages/Finanzas/SATXMLRecibidos.cshtml")]

namespace EnlaceComercialPro.Pages.Finanzas
{
    #line hidden
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
#nullable restore
#line 14 "C:\Proyectos\EnlaceComercialPro\Pages\Finanzas\SATXMLRecibidos.cshtml"
using System.Net.Http;

#line default
#line hidden
#nullable disable
#nullable restore
#line 15 "C:\Proyectos\EnlaceComercialPro\Pages\Finanzas\SATXMLRecibidos.cshtml"

#line default
#line hidden
#nullable disable
#nullable restore
#line 16 "C:\Proyectos\EnlaceComercialPro\Pages\Finanzas\SATXMLRecibidos.cshtml"
using System.Text.Json;

#line default
#line hidden
#nullable disable
#nullable restore
#line 17 "C:\Proyectos\EnlaceComercialPro\Pages\Finanzas\SATXMLRecibidos.cshtml"

#line default
#line hidden
#nullable disable
#nullable restore
#line 18 "C:\Proyectos\EnlaceComercialPro\Pages\Finanzas\SATXMLRecibidos.cshtml"
using EnlaceComercialPro.Models;

#line default
#line hidden
#nullable disable
#nullable restore
#line 19 "C:\Proyectos\EnlaceComercialPro\Pages\Finanzas\SATXMLRecibidos.cshtml"

#line default
#line hidden
#nullable disable
#nullable restore
#line 20 "C:\Proyectos\EnlaceComercialPro\Pages\Finanzas\SATXMLRecibidos.cshtml"
using EnlaceComercialPro.Services;

#line default
#line hidden
#nullable disable
#nullable restore
#line 21 "C:\Proyectos\EnlaceComercialPro\Pages\Finanzas\SATXMLRecibidos.cshtml"
using Microsoft.AspNetCore.Authorization;

#line default
#line hidden
#nullable disable
#nullable restore
#line 22 "C:\Proyectos\EnlaceComercialPro\Pages\Finanzas\SATXMLRecibidos.cshtml"
using Microsoft.Extensions.Options;

#line default
#line hidden
#nullable disable
#nullable restore
#line 23 "C:\Proyectos\EnlaceComercialPro\Pages\Finanzas\SATXMLRecibidos.cshtml"
using Microsoft.Data.SqlClient;

#line default
#line hidden
#nullable disable
#nullable restore
#line 24 "C:\Proyectos\EnlaceComercialPro\Pages\Finanzas\SATXMLRecibidos.cshtml"

#line default
#line hidden
#nullable disable
#nullable restore
#line 25 "C:\Proyectos\EnlaceComercialPro\Pages\Finanzas\SATXMLRecibidos.cshtml"
using System.Text.Json.Serialization;

#line default
#line hidden
#nullable disable
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Pages/Finanzas/SATXMLRecibidos.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Pages_Finanzas_SATXMLRecibidos : global::Microsoft.AspNetCore.Mvc.RazorPages.Page
    {
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line 3 "C:\Proyectos\EnlaceComercialPro\Pages\Finanzas\SATXMLRecibidos.cshtml"
  
    ViewData["Title"] = "XML Recibidos SAT";
    ViewData["MenuActivo"] = "SATXMLRecibidos";
    Layout = "_Layout";

#line default
#line hidden
#nullable disable

            WriteLiteral("\n");
            DefineSection("Styles", async() => {
                WriteLiteral(@"
<style>
    :root { --fin-bg: #f8fafc; --timbrada: #059669; --no-timbrada: #d97706; }
    body { background: var(--fin-bg) !important; font-family: 'Inter', system-ui, sans-serif; }

    /* ── Hero ── */
    .fin-hero {
        background: linear-gradient(135deg, #1e3a5f 0%, #1e293b 60%, #0f172a 100%);
        border-radius: 20px; padding: 2rem 3rem; color: white;
        position: relative; overflow: hidden; margin-bottom: 2rem;
        box-shadow: 0 10px 30px rgba(15, 23, 42, 0.18);
    }
    .fin-hero::after {
        content: ''; position: absolute; width: 400px; height: 400px;
        border-radius: 50%; border: 60px solid rgba(255,255,255,0.03);
        top: -150px; right: -60px; pointer-events: none;
    }
    .fin-hero-title { font-weight: 800; font-size: 1.75rem; margin-bottom: 0.3rem; z-index: 2; position: relative; }

    /* ── Control bar ── */
    .control-bar {
        background: white; border-radius: 100px; padding: 0.6rem 1.5rem;
        box-shadow: 0 4px 20px rgba(0,0,0,0.04); border: 1px solid rgba(0,0,0,0.04);
        display: flex; align-items: center; flex-wrap: wrap; gap: 0.8rem; margin-bottom: 1.5rem;
    }
    .client-input {
        border: 1px solid #e2e8f0; border-radius: 50px; padding: 0.45rem 1rem;
        font-size: 0.85rem; font-weight: 500; background: #f8fafc; outline: none;
        min-width: 250px;
    }
    .client-input:focus { background: white; border-color: #3b82f6; box-shadow: 0 0 0 3px rgba(59,130,246,0.1); }

    /* ── Table ── */
    .fin-card { background: white; border-radius: 16px; padding: 1.5rem; box-shadow: 0 4px 20px rgba(0,0,0,0.03); border: 1px solid rgba(0,0,0,0.04); }
    .table-fin { width: 100% !important; margin-top: 1rem; font-size: 0.85rem; }
    .table-fin thead th {
        background: white; color: #64748b; font-weight: 700; text-transform: uppercase;
        letter-spacing: 0.5px; border-bottom: 2px solid #f1f5f9; padding: 1rem;
    }
    .table-fin tbody tr { transition: all 0.2s; border-bottom: 1px solid #f1f5f9; }
    .table-fin tbody tr:hover { background-color: #f8fafc; transform: scale(1.002); }
    .table-fin td { padding: 1rem; vertical-align: middle; color: #334155; font-weight: 500; }
    
    .text-uuid { font-family: monospace; font-size: 0.75rem; color: #64748b; background: #f1f5f9; padding: 2px 6px; border-radius: 4px; cursor: pointer; }
    .btn-action { width: 32px; height: 32px; padding: 0; display: inline-flex; align-items: center; justify-content: center; border-radius: 8px; transition: all 0.2s; }
    .btn-action:hover { transform: translateY(-2px); box-shadow: 0 4px 10px rgba(0,0,0,0.1); }
    
    .pill-ok { background: #dcfce7; color: #166534; padding: 0.3rem 0.8rem; border-radius: 50px; font-weight: 700; font-size: 0.75rem; display: inline-flex; align-items: center; }
    .pill-canc { background: #fee2e2; color: #991b1b; padding: 0.3rem 0.8rem; border-radius: 50px; font-weight: 700; font-size: 0.75rem; display: inline-flex; align-items: center; }

</style>
<!-- DataTables -->
<link rel=""stylesheet"" href=""https://cdn.datatables.net/1.13.6/css/dataTables.bootstrap5.min.css"" />
<link rel=""stylesheet"" href=""https://cdn.datatables.net/responsive/2.5.0/css/responsive.bootstrap5.min.css"" />
<!-- SweetAlert2 -->
<link rel=""stylesheet"" href=""https://cdn.jsdelivr.net/npm/sweetalert2@11/dist/sweetalert2.min.css"">
");
            }
            );
            WriteLiteral(@"
<div class=""container-fluid px-4 py-4"">

    <!-- Hero -->
    <div class=""fin-hero d-flex justify-content-between align-items-center"">
        <div>
            <div class=""d-flex align-items-center gap-2 mb-2"">
                <span class=""badge bg-white text-primary px-3 py-1 rounded-pill fw-bold"">Compras</span>
            </div>
            <h1 class=""fin-hero-title mb-0"">XML Recibidos SAT</h1>
            <p class=""text-white-50 mt-2 mb-0"" style=""max-width: 500px; font-size: 0.95rem;"">
                Consulta los documentos XML descargados del SAT y procésalos como Compras en BriteVex Comercial Automáticamente.
            </p>
        </div>
        <div class=""d-none d-md-block"" style=""z-index:2"">
            <i class=""bi bi-cloud-arrow-down"" style=""font-size: 5rem; opacity: 0.2;""></i>
        </div>
    </div>

    <!-- Filtros -->
    <div class=""control-bar d-flex justify-content-between"">
        <div class=""d-flex gap-2"">
            <div class=""position-relative"">
                <i class=""bi ");
            WriteLiteral(@"bi-search position-absolute top-50 start-0 translate-middle-y ms-3 text-muted""></i>
                <input type=""text"" id=""txtBuscar"" class=""client-input ps-5"" placeholder=""Buscar RFC, Nombre, UUID..."">
            </div>
            <button class=""btn btn-primary rounded-pill px-4 fw-bold shadow-sm"" onclick=""cargarDatos(false, true)"">
                <i class=""bi bi-arrow-clockwise me-1""></i> Actualizar
            </button>
            <button class=""btn btn-outline-primary rounded-pill px-4 fw-bold shadow-sm"" onclick=""iniciarSincronizacionADD()"" id=""btnSyncADD"" title=""Sincronizar Inmediatamente con Visor Documentos Digitales"">
                <i class=""bi bi-hdd-network me-1""></i> Sync ADD
            </button>
            <button class=""btn btn-outline-success rounded-pill px-4 fw-bold shadow-sm"" onclick=""iniciarSincronizacionFisica()"" id=""btnSyncFs"" title=""Cargar facturas XML de la carpeta fija."">
                <i class=""bi bi-folder-symlink me-1""></i> Sync Carpeta
            </button>
        </div");
            WriteLiteral(@">
    </div>

    <div class=""fin-card"">
        <table id=""tblXML"" class=""table table-fin w-100"">
            <thead>
                <tr>
                    <th>Fecha</th>
                    <th>Emisor</th>
                    <th>Documento</th>
                    <th>Total</th>
                    <th>Estado SAT</th>
                    <th>Procesado</th>
                    <th class=""text-end"">Acciones</th>
                </tr>
            </thead>
            <tbody>
                <!-- JS Populate -->
            </tbody>
        </table>
    </div>
</div>

");
            DefineSection("Scripts", async() => {
                WriteLiteral(@"
<script src=""https://code.jquery.com/jquery-3.7.0.min.js""></script>
<script src=""https://cdn.datatables.net/1.13.6/js/jquery.dataTables.min.js""></script>
<script src=""https://cdn.datatables.net/1.13.6/js/dataTables.bootstrap5.min.js""></script>
<script src=""https://cdn.datatables.net/responsive/2.5.0/js/dataTables.responsive.min.js""></script>
<script src=""https://cdn.datatables.net/responsive/2.5.0/js/responsive.bootstrap5.min.js""></script>
<script src=""https://cdn.jsdelivr.net/npm/sweetalert2@11""></script>
<script src=""https://cdnjs.cloudflare.com/ajax/libs/moment.js/2.29.4/moment.min.js""></script>
<script src=""https://cdnjs.cloudflare.com/ajax/libs/moment.js/2.29.4/locale/es.min.js""></script>

<script>
    moment.locale('es');
    let tbXML = null;
    let currentOffset = 0;
    const fetchLimit = 50;
    let isLoading = false;
    let hasMoreData = true;

    function escHtml(v) {
        return String(v ?? '').replace(/[&<>""']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '""': '&quot;', ""'"": '&#39;' })[c]);
    }

    $(document).ready(function () {
        initTable();
        cargarDatos(false, true);

        $('#txtBuscar').on('keyup', function (e) {
            if(e.key === 'Enter') cargarDatos(false, true);
        });

        // Detectar scroll hasta el final de la página (margen de 200px)
        $(window).scroll(function() {
            if ($(window).scrollTop() + $(window).height() >= $(document).height() - 200) {
                if (hasMoreData && !isLoading) {
                    cargarDatos(true, false);
                }
            }
        });
    });

    function initTable() {
        tbXML = $('#tblXML').DataTable({
            responsive: true,
            language: { url: '//cdn.datatables.net/plug-ins/1.13.6/i18n/es-ES.json' },
            order: [], // Sin orden inicial
            paging: false,
            bInfo: false,
            dom: '<""top"">rt<""bottom"">',
            columns: [
                { data: 'fechaEmision', render: v => moment(v).format('DD MMM YYYY, HH:mm') },
                { 
                    data: 'razonSocial', 
                    render: (data, type, row) => `
                        <div class=""fw-bold text-dark text-truncate"" style=""max-width:200px;"" title=""${escHtml(data)}"">${escHtml(data || 'N/A')}</div>
                        <div class=""small text-muted"">${escHtml(row.rfcEmisor)}</div>
                    ` 
                },
                { 
                    data: 'uuid', 
                    render: (data, type, row) => `
                        <div><strong class=""text-dark"">${escHtml(row.serie || '')}${row.folio ? '-' + escHtml(row.folio) : ''}</strong></div>
                        <div class=""text-uuid mt-1"" onclick=""copiarUUID(${escHtml(JSON.stringify(data))})"" title=""Copiar UUID""><i class=""bi bi-front me-1""></i>${escHtml(data.substring(0,8))}...</div>
                    ` 
                },
                { 
                    data: 'total', 
                    render: (v, type, row) => `
                        <div class=""fw-bold"">${new Intl.NumberFormat('es-MX', {style:'currency',currency:'MXN'}).format(v)}</div>
                        <div class=""small text-muted"">${escHtml(row.moneda || 'MXN')}</div>
                    `
                },
                { 
                    data: 'status', 
                    render: v => v?.toLowerCase() === 'vigente' 
                        ? `<span class=""pill-ok""><i class=""bi bi-check-circle-fill me-1""></i>Vigente</span>` 
                        : `<span class=""pill-canc""><i class=""bi bi-x-circle-fill me-1""></i>${escHtml(v)}</span>` 
                },
                {
                    data: 'docAssigned',
                    render: (v, type, row) => v === 1 
                        ? `<span class=""badge bg-secondary""><i class=""bi bi-briefcase-fill me-1""></i>Registrada</span>${row.moduleName ? `<br><small class=""text-muted"" style=""font-size: 0.70em;"">${escHtml(row.moduleName)}</small>` : ''}` 
                        : `<span class=""badge bg-light text-dark border""><i class=""bi bi-clock me-1""></i>Pendiente</span>`
                },
                {
                    data: null,
                    className: 'text-end',
                    render: (data, type, row) => {
                        let btn = '<div class=""d-flex gap-1 justify-content-end"">';
                        
                        btn += `<a class=""btn btn-outline-secondary btn-action"" title=""Descargar XML Físico"" href=""/api/SATXML/descargar/${escHtml(encodeURIComponent(row.uuid))}"" target=""_blank"">
                                    <i class=""bi bi-download""></i>
                                </a>`;

                        if (row.docAssigned !== 1) { // No registrada en comercial
                            btn += `<button class=""btn btn-outline-primary btn-action"" title=""Procesar a BriteVex Comercial"" onclick='procesarCompra(${escHtml(JSON.stringify(row))})'>
                                      <i class=""bi bi-cloud-arrow-up-fill""></i>
                                   </button>`;
                        } else {
                            btn += `<button class=""btn btn-outline-success btn-action"" title=""Documento Vinculado"" disabled>
                                      <i class=""bi bi-check-all""></i>
                                   </button>`;
                        }
                        
                        btn += '</div>';
                        return btn;
                    }
                }
            ]
        });
    }

    async function cargarDatos(append = false, forzarLoading = false) {
        if(isLoading) return;
        isLoading = true;

        if(!append) {
            currentOffset = 0;
            hasMoreData = true;
            if(forzarLoading) {
                Swal.fire({ title: 'Buscando XMLs...', text: 'Obteniendo comprobantes desde ADD', allowOutsideClick: false, didOpen: () => Swal.showLoading() });
            }
        } else {
            const tempLoader = $('<div id=""scrollLoader"" class=""text-center py-3""><div class=""spinner-border text-primary spinner-border-sm""></div> <span class=""ms-2 small text-muted"">Cargando 50 comprobantes más...</span></div>');
            $('.bottom').empty().append(tempLoader);
        }
        
        try {
            const search = $('#txtBuscar').val() || '';
            const res = await fetch(`/api/SATXML/recibidos?limit=${fetchLimit}&offset=${currentOffset}&search=${encodeURIComponent(search)}`);
            const json = await res.json();
            
            if (!res.ok) throw new Error(json.message || 'Error del servidor');
            
            if(!append) tbXML.clear();
            tbXML.rows.add(json.data).draw(false);
            
            currentOffset += json.data.length;
            if(json.data.length < fetchLimit) hasMoreData = false;
            
            if(!append && forzarLoading) Swal.close();
            $('#scrollLoader').remove();

            $('.bottom').html(`<div class=""text-center small text-muted py-3"">${hasMoreData ? `Mostrando ${currentOffset} comprobantes. Desplaza hacia abajo para cargar más...` : `Se mostraron todos los comprobantes de la búsqueda (${currentOffset}).`}</div>`);
        } catch(e) {
            if(!append && forzarLoading) Swal.fire('Error', e.message, 'error');
            else console.error(e);
            $('#scrollLoader').remove();
        } finally {
            isLoading = false;
        }
    }

    function copiarUUID(uuid) {
        navigator.clipboard.writeText(uuid).then(() => {
            const t = Object.assign(document.createElement('div'), {
                className: 'position-fixed bottom-0 end-0 m-3 alert alert-dark shadow-lg small px-3 py-2',
                innerHTML: `<i class=""bi bi-clipboard-check me-1""></i> UUID copiado`,
                style: 'z-index:9999; min-width:200px;'
            });
            document.body.appendChild(t);
            setTimeout(() => t.remove(), 1800);
        });
    }

    async function procesarCompra(row) {
        const conf = await Swal.fire({
            title: '¿Procesar a BriteVex?',
            html: `Generar documento para:<br><strong>${escHtml(row.razonSocial || row.rfcEmisor)}</strong><br><br>UUID: ${escHtml(row.uuid)}
                   <div class=""mt-3"">
                       <label class=""form-label text-start w-100 fw-bold small text-muted"">Tipo de Documento:</label>
                       <select id=""swal-module-id"" class=""form-select"">
                           <option value=""152"">Factura de Compra</option>
                           <option value=""242"" selected>Gastos (Recomendado)</option>
                           <option value=""183"">Órdenes de Compra</option>
                       </select>
                   </div>
                   <div class=""mt-3 form-check text-start"">
                       <input class=""form-check-input"" type=""checkbox"" id=""swal-force-sdk"">
                       <label class=""form-check-label text-muted small"" for=""swal-force-sdk"">
                           Mecanismo Fallback (Vía DLL Legacy Comercial)
                       </label>
                   </div>`,
            icon: 'question',
            showCancelButton: true,
            confirmButtonText: 'Registrar en Comercial',
            cancelButtonText: 'Cancelar',
            preConfirm: () => {
                return {
                    moduleId: document.getElementById('swal-module-id').value,
                    forceSdk: document.getElementById('swal-force-sdk').checked
                };
            }
        });

        if (!conf.isConfirmed) return;
        const selectedModuleId = parseInt(conf.value.moduleId);
        const forceSdk = conf.value.forceSdk;

        // PASO 1: Obtener los conceptos reales del XML desde el backend
        Swal.fire({ title: 'Leyendo XML...', text: 'Extrayendo conceptos del comprobante', allowOutsideClick: false, didOpen: () => Swal.showLoading() });

        let productos = [];
        try {
            const resConceptos = await fetch(`/api/SATXML/conceptos/${encodeURIComponent(row.uuid)}`);
            const dataConceptos = await resConceptos.json();

            if (resConceptos.ok && dataConceptos.success && dataConceptos.conceptos?.length > 0) {
                // Mapear los conceptos reales del XML al formato del SDK
                productos = dataConceptos.conceptos.map(c => ({
                    clave: c.clave,
                    descripcion: c.descripcion,
                    cantidad: c.cantidad,
                    precio: c.valorUnitario,
                    tasaIva: c.tasaIva
                }));
            } else {
                // Si no se pudo leer el XML físico, advertir al usuario
                const fallback = await Swal.fire({
                    icon: 'warning',
                    title: 'No se pudo leer el XML',
                    html: dataConceptos.message || 'No se encontró el archivo XML físico.<br>¿Desea continuar con un concepto genérico?',
                    showCancelButton: true,
                    confirmButtonText: 'Continuar igualmente',
                    cancelButtonText: 'Cancelar'
                });
                if (!fallback.isConfirmed) return;

                // Fallback: concepto genérico con total aproximado
                productos = [{ clave: 'G01', descripcion: 'Compra general (sin desglose XML)', cantidad: 1, precio: row.total / 1.16, tasaIva: 16 }];
            }
        } catch (e) {
            const fallback = await Swal.fire({
                icon: 'warning',
                title: 'Error de conexión al leer XML',
                html: 'No se pudo contactar al servidor para leer el XML.<br>¿Continuar con concepto genérico?',
                showCancelButton: true,
                confirmButtonText: 'Continuar',
                cancelButtonText: 'Cancelar'
            });
            if (!fallback.isConfirmed) return;
            productos = [{ clave: 'G01', descripcion: 'Compra general (sin desglose XML)', cantidad: 1, precio: row.total / 1.16, tasaIva: 16 }];
        }

        // PASO 2: Enviar al SDK con los conceptos reales
        Swal.fire({ title: 'Procesando...', text: `Registrando ${productos.length} concepto(s) en BriteVex Comercial`, allowOutsideClick: false, didOpen: () => Swal.showLoading() });

        try {
            const payload = {
                uuid: row.uuid,
                rfc: row.rfcEmisor,
                nombre: row.razonSocial || 'Proveedor ' + row.rfcEmisor,
                serie: row.serie || 'INVOICE',
                folio: row.folio || '',
                moduleId: selectedModuleId,
                forceSdk: forceSdk,
                productos: productos
            };

            const res = await fetch('/api/SATXML/procesar-compra', {
                method: 'POST',
                headers: { 'Content-Type': 'application/json' },
                body: JSON.stringify(payload)
            });
            const data = await res.json();

            if (!res.ok) throw new Error(data.message || 'Error HTTP del bridge');
            if (!data.success) throw new Error(data.mensaje || 'Error desconocido del SDK');

            const resumenConceptos = productos.map(p => `• ${escHtml(p.descripcion)} (x${escHtml(p.cantidad)})`).join('<br>');
            Swal.fire('¡Éxito!', `La compra se registró correctamente.<br>Documento ID: ${escHtml(data.documentId)}<br><br><small>${resumenConceptos}</small>`, 'success');
            cargarDatos(false, false);

        } catch (e) {
            Swal.fire('Error', e.message, 'error');
        }
    }


    async function iniciarSincronizacionFisica() {
        const btn = document.getElementById('btnSyncFs');
        const prevHtml = btn.innerHTML;
        btn.innerHTML = '<span class=""spinner-border spinner-border-sm me-1""></span> Leyendo Carpeta...';
        btn.disabled = true;

        try {
            const res = await fetch('/api/SATXML/importar-directorio', { method: 'POST' });
            const data = await res.json();

            if(res.ok && data.success) {
                Swal.fire({
                    icon: 'success',
                    title: 'Sincronización Completada',
                    text: data.message,
                    confirmButtonText: 'Aceptar'
                }).then(() => { if(data.insertados > 0) cargarDatos(false, true); });
            } else {
                Swal.fire('Aviso', data.message || 'Error desconocido al explorar carpeta', 'warning');
            }
        } catch(e) {
            Swal.fire('Error', 'Fallo de conexión al lanzar la sincronización.', 'error');
        } finally {
            btn.innerHTML = prevHtml;
            btn.disabled = false;
        }
    }

    async function iniciarSincronizacionADD() {
            const btn = document.getElementById('btnSyncADD');
            const prevHtml = btn.innerHTML;
            btn.innerHTML = '<span class=""spinner-border spinner-border-sm me-1""></span> Leyendo ADD...';
            btn.disabled = true;

            try {
                const res = await fetch('/api/SATXML/importar-add', { method: 'POST' });
                const data = await res.json();

                if(res.ok && data.success) {
                    Swal.fire({
                        icon: 'success',
                        title: 'ADD Sincronizado',
                        text: data.message,
                        confirmButtonText: 'Aceptar'
                    }).then(() => { if(data.insertados > 0) cargarDatos(false, true); });
                } else {
                    Swal.fire('Atención', data.message || 'Error al conectar con la base de datos del ADD.', 'warning');
                }
            } catch(e) {
                Swal.fire('Error', 'No se pudo alcanzar el servicio de importación ADD.', 'error');
            } finally {
                btn.innerHTML = prevHtml;
                btn.disabled = false;
            }
        }
    </script>
");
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
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<SATXMLRecibidosModel> Html { get; private set; } = default!;
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.ViewDataDictionary<SATXMLRecibidosModel> ViewData => (global::Microsoft.AspNetCore.Mvc.ViewFeatures.ViewDataDictionary<SATXMLRecibidosModel>)PageContext?.ViewData;
        public SATXMLRecibidosModel Model => ViewData.Model;
    }
}
#pragma warning restore 1591
