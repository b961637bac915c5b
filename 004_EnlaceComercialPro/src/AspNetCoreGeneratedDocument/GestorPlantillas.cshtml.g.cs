#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_SynoBex_GestorPlantillas), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/GestorPlantillas.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line default
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Builder;
    using Microsoft.AspNetCore.Components;
    using Microsoft.AspNetCore.Components.Web;
    using Microsoft.AspNetCore.Components.Web.Virtualization;
    using Microsoft.AspNetCore.DataProtection;
    using Microsoft.AspNetCore.Hosting;
    using Microsoft.AspNetCore.Http;
    using Microsoft.AspNetCore.Http.Features;
    using Microsoft.AspNetCore.Localization;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    using Microsoft.AspNetCore.Routing;
    using Microsoft.Extensions.Configuration;
    using Microsoft.Extensions.DependencyInjection;
    using Microsoft.Extensions.Hosting;
    using Microsoft.Extensions.Localization;
    using Microsoft.Extensions.Logging;
    using System.Net.Http;
    using System.Net.Http.Headers;
    using System.Security.Claims;
    using System.Security.Cryptography;
    using System.Text.Encodings.Web;
    using System.Text.Json;
    using System.Text.Json.Serialization;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Runtime.Loader;
#line 2 "C:\SynoBex\Views\_ViewImports.cshtml"
using Microsoft.AspNetCore.Mvc;

#line default
#line hidden
#nullable restore
#line 3 "C:\SynoBex\Views\_ViewImports.cshtml"
using Microsoft.AspNetCore.Mvc.Rendering;

#line default
#line hidden
#nullable restore
#line 4 "C:\SynoBex\Views\_ViewImports.cshtml"
using Microsoft.Extensions.Primitives;

#line default
#line hidden
#nullable restore
#line 5 "C:\SynoBex\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable restore
#line 6 "C:\SynoBex\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable restore
#line 7 "C:\SynoBex\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable restore
#line 8 "C:\SynoBex\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable restore
#line 9 "C:\SynoBex\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable restore
#line 10 "C:\SynoBex\Views\_ViewImports.cshtml"
using EnlaceSuite.Shared;

#line default
#line hidden
#nullable restore
#line 1 "C:\SynoBex\Views\SynoBex\GestorPlantillas.cshtml"

#line default
#line hidden
#nullable restore
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/GestorPlantillas.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable restore
    internal sealed class Views_SynoBex_GestorPlantillas : Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    #nullable disable
    {
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line 2 "C:\SynoBex\Views\SynoBex\GestorPlantillas.cshtml"
  
    Layout = "~/Views/Shared/_Layout.cshtml";
    ViewData["Title"] = "Gestor Maestro de Plantillas";
    ViewData["Subtitle"] = "Editor Visual Dinámico";
    ViewData["MenuActivo"] = "GestorPlantillas";

#line default
#line hidden
#nullable disable
            WriteLiteral(@"
<link rel=""stylesheet"" href=""https://cdnjs.cloudflare.com/ajax/libs/monaco-editor/0.40.0/min/vs/editor/editor.main.min.css"">
<style>
    .template-sidebar { width: 300px; background: #fff; border-right: 1px solid #e2e8f0; display: flex; flex-direction: column; }
    .template-list { flex-grow: 1; overflow-y: auto; padding: 1rem; }
    .template-item { padding: 12px 15px; border-radius: 8px; margin-bottom: 8px; cursor: pointer; border: 1px solid transparent; transition: all 0.2s; display: flex; align-items: center; gap: 10px; }
    .template-item:hover { background: #f8fafc; border-color: #e2e8f0; }
    .template-item.active { background: #eff6ff; border-color: #3b82f6; box-shadow: 0 2px 4px rgba(59,130,246,0.1); }
    .editor-header { display: flex; align-items: center; justify-content: space-between; padding: 15px 20px; background: #fff; border-bottom: 1px solid #e2e8f0; }
    #monaco-container { flex-grow: 1; border-top: 1px solid #e2e8f0; }
</style>

<div class=""d-flex w-100"" style=""height: calc(100vh - 1");
            WriteLiteral(@"20px); border-radius: 12px; overflow: hidden; box-shadow: 0 4px 6px -1px rgba(0,0,0,0.1); border: 1px solid #e2e8f0;"">
    <div class=""template-sidebar"">
        <div class=""p-3 bg-light border-bottom d-flex justify-content-between align-items-center"">
            <h6 class=""mb-0 fw-bold""><i class=""bi bi-file-code me-2 text-primary""></i>Archivos en Bóveda</h6>
            <div class=""d-flex gap-1"">
                <button class=""btn btn-sm btn-outline-info py-0"" data-bs-toggle=""modal"" data-bs-target=""#modalManualScriban"" title=""Diccionario de Variables""><i class=""bi bi-journal-code""></i></button>
                <button class=""btn btn-sm btn-outline-secondary py-0"" onclick=""cargarLista()"" title=""Refrescar Lista""><i class=""bi bi-arrow-clockwise""></i></button>
            </div>
        </div>
        <div class=""template-list"" id=""listaPlantillas"">
            <div class=""text-center py-5 text-muted""><i class=""bi bi-hourglass-split d-block mb-2 fs-3""></i>Cargando...</div>
        </div>
        <div class=""p-3");
            WriteLiteral(@" bg-light border-top text-center"">
            <small class=""text-muted d-block""><i class=""bi bi-shield-check text-success""></i> Accediendo a C:\SynoBex</small>
        </div>
    </div>
    
    <div class=""d-flex flex-column flex-grow-1 bg-white"">
        <div class=""editor-header"">
            <div>
                <h5 class=""mb-0 fw-bold"" id=""lblArchivoActual""><i class=""bi bi-file-earmark-text text-primary me-2""></i>Ningún formato</h5>
                <small class=""text-muted"" id=""lblRutaAbsoluta"">Seleccione un archivo de la lista</small>
            </div>
            <div class=""d-flex gap-2"">
                <button class=""btn btn-outline-secondary shadow-sm"" onclick=""clonarPlantilla();"" id=""btnClonar"" disabled><i class=""bi bi-copy""></i> Clonar</button>
                <button class=""btn btn-outline-info shadow-sm"" onclick=""togglePreview();"" id=""btnPreview""><i class=""bi bi-layout-split""></i> Ver Diseño (En Vivo)</button>
                <button class=""btn btn-outline-danger shadow-sm"" onclic");
            WriteLiteral(@"k=""restaurar();"" id=""btnRestaurar"" disabled><i class=""bi bi-arrow-counterclockwise""></i> Deshacer Todo</button>
                <button class=""btn btn-primary shadow-sm"" onclick=""guardarPlantilla();"" id=""btnGuardar"" disabled><i class=""bi bi-floppy""></i> Guardar Plantilla (En Vivo)</button>
            </div>
        </div>
        <div class=""d-flex flex-grow-1"" style=""height: 0;"">
            <div id=""monaco-container"" class=""w-100 h-100 border-end""></div>
            <div id=""preview-wrapper"" class=""w-50 h-100 d-none bg-light flex-column"">
                <div class=""bg-dark text-white px-2 py-1 small d-flex justify-content-between align-items-center"">
                    <span><i class=""bi bi-eye""></i> Renderizado Visual (Scriban Ignorado)</span>
                    <button class=""btn btn-sm btn-link text-white p-0"" onclick=""togglePreview()""><i class=""bi bi-x-lg""></i></button>
                </div>
                <!-- El atributo sandbox permite que se despliegue CSS pero sin scripts externos por segurid");
            WriteLiteral(@"ad -->
                <iframe id=""preview-frame"" sandbox="""" class=""w-100 flex-grow-1"" style=""border:none; background:#fff;""></iframe>
            </div>
        </div>
    </div>
</div>

<!-- MODAL MANUAL DE VARIABLES SCRIBAN -->
<div class=""modal fade"" id=""modalManualScriban"" tabindex=""-1"" aria-hidden=""true"">
    <div class=""modal-dialog modal-xl modal-dialog-scrollable"">
        <div class=""modal-content"">
            <div class=""modal-header bg-dark text-white"">
                <h5 class=""modal-title""><i class=""bi bi-book-half me-2""></i> Diccionario de Códigos (Scriban)</h5>
                <button type=""button"" class=""btn-close btn-close-white"" data-bs-dismiss=""modal"" aria-label=""Cerrar""></button>
            </div>
            <div class=""modal-body"" style=""font-size: 0.9rem;"">
                <div class=""alert alert-info"">
                    <i class=""bi bi-info-circle-fill me-2""></i> Envuelve cualquier variable en llaves dobles (ej. <code>{{ maestro.cliente }}</code>) para inyectar su valor.
                </d");
            WriteLiteral(@"iv>
                
                <h5 class=""text-primary mt-4 border-bottom pb-2"">📦 Remisión de Pedidos (RemisionPedido.html)</h5>
                
                <h6 class=""mt-3 fw-bold"">Cabecera del Pedido</h6>
                <table class=""table table-sm table-bordered"">
                    <thead class=""table-light""><tr><th>Código</th><th>Descripción</th></tr></thead>
                    <tbody>
                        <tr><td><code>{{ maestro.id_pedido }}</code></td><td>Folio / ID de base de datos</td></tr>
                        <tr><td><code>{{ maestro.cliente }}</code></td><td>Nombre del Cliente</td></tr>
                        <tr><td><code>{{ maestro.empresa_emisora }}</code></td><td>Razón Social (Ej. CalteTia)</td></tr>
                        <tr><td><code>{{ maestro.planta }}</code></td><td>Planta destino</td></tr>
                        <tr><td><code>{{ maestro.fecha_pedido }}</code></td><td>Fecha en dd/mm/yyyy</td></tr>
                        <tr><td><code>{{ maestro.hora_pedi");
            WriteLiteral(@"do }}</code></td><td>Hora formato 24hrs (14:30)</td></tr>
                        <tr><td><code>{{ maestro.estatus }}</code></td><td>Estatus (Ej. SURTIDO)</td></tr>
                        <tr><td><code>{{ maestro.notas }}</code></td><td>Observaciones</td></tr>
                        <tr><td><code>{{ total_general }}</code></td><td>Sumatoria de importe neto</td></tr>
                    </tbody>
                </table>

                <h6 class=""mt-3 fw-bold"">Filas de Productos (Usar dentro de <code>{{ for item in items }} ... {{ end }}</code>)</h6>
                <table class=""table table-sm table-bordered"">
                    <thead class=""table-light""><tr><th>Código</th><th>Descripción</th></tr></thead>
                    <tbody>
                        <tr><td><code>{{ item.fila }}</code></td><td>Número de renglón (1,2,3...)</td></tr>
                        <tr><td><code>{{ item.codigo }}</code></td><td>SKU Corto del producto</td></tr>
                        <tr><td><code>{{ item.cantidad }}</code");
            WriteLiteral(@"></td><td>Unidades vendidas</td></tr>
                        <tr><td><code>{{ item.descripcion }}</code></td><td>Nombre del artículo</td></tr>
                        <tr><td><code>{{ item.precio_unitario }}</code></td><td>Precio por pieza</td></tr>
                        <tr><td><code>{{ item.subtotal }}</code></td><td>Subtotal matematico (cant * precio)</td></tr>
                    </tbody>
                </table>

                <h5 class=""text-primary mt-5 border-bottom pb-2"">🧾 Contra Recibos (ContraRecibo.html)</h5>
                
                <h6 class=""mt-3 fw-bold"">Cabecera y Totales Generales</h6>
                <table class=""table table-sm table-bordered"">
                    <thead class=""table-light""><tr><th>Código</th><th>Descripción</th></tr></thead>
                    <tbody>
                        <tr><td><code>{{ maestro.id_cr }}</code></td><td>Folio del Contra Recibo</td></tr>
                        <tr><td><code>{{ maestro.official_name }}</code></td><td>Empresa facturada</td");
            WriteLiteral(@"></tr>
                        <tr><td><code>{{ maestro.fecha_cr_formateada }}</code></td><td>Día de captura (dd/mm/yyyy)</td></tr>
                        <tr><td><code>{{ suma_subtotal_general }}</code></td><td>Suma cruda de Facturas (Sin Impuestos)</td></tr>
                        <tr><td><code>{{ suma_impuestos_general }}</code></td><td>Impuestos trasladados globales</td></tr>
                        <tr><td><code>{{ gran_total }}</code></td><td>Total global del Recibo completo a cobrar</td></tr>
                        <tr><td><code>{{ mostrar_agrupacion }}</code></td><td>Verdadero si el cliente tiene varias sucursales en un solo pago</td></tr>
                    </tbody>
                </table>

                <h6 class=""mt-3 fw-bold"">Agrupaciones (Usar en ciclo principal <code>{{ for g in grupos }} ... {{ end }}</code>)</h6>
                <table class=""table table-sm table-bordered"">
                    <thead class=""table-light""><tr><th>Código</th><th>Descripción</th></tr></thead>
              ");
            WriteLiteral(@"      <tbody>
                        <tr><td><code>{{ g.llave }}</code></td><td>Nombre de Sucursal/Planta Titulo</td></tr>
                        <tr><td><code>{{ g.subtotal_grupo }}</code></td><td>Subtotal de la sucursal</td></tr>
                        <tr><td><code>{{ g.impuestos_grupo }}</code></td><td>Impuestos exclusivos de la Sucursal</td></tr>
                        <tr><td><code>{{ g.total_grupo }}</code></td><td>Total (Cobro) de facturas de esta Planta</td></tr>
                    </tbody>
                </table>

                 <h6 class=""mt-3 fw-bold"">Facturas de Planta (Ciclo anidado <code>{{ for i in g.items }} ... {{ end }}</code>)</h6>
                <table class=""table table-sm table-bordered"">
                    <thead class=""table-light""><tr><th>Código</th><th>Descripción</th></tr></thead>
                    <tbody>
                        <tr><td><code>{{ i.folio_factura }}</code></td><td>Serie Folio / UUID Factura Fiscal</td></tr>
                        <tr><td><code>{{ i.fech");
            WriteLiteral(@"a_factura }}</code></td><td>Fecha original de la factura</td></tr>
                        <tr><td><code>{{ i.titulo_factura }}</code></td><td>Referencia interna</td></tr>
                        <tr><td><code>{{ i.subtotal }}</code></td><td>Subtotal de Factura Indv.</td></tr>
                        <tr><td><code>{{ i.impuestos }}</code></td><td>Impuestos Factura Indv.</td></tr>
                        <tr><td><code>{{ i.total }}</code></td><td>Total Factura Indv.</td></tr>
                    </tbody>
                </table>

            </div>
            <div class=""modal-footer bg-light"">
                <button type=""button"" class=""btn btn-secondary"" data-bs-dismiss=""modal"">Entendido</button>
            </div>
        </div>
    </div>
</div>

<script src=""https://cdnjs.cloudflare.com/ajax/libs/monaco-editor/0.40.0/min/vs/loader.min.js""></script>

<script>
    // Script inline — NO en ");
            WriteLiteral(@"@section Scripts para compatibilidad con lazy-load

    if (typeof window._gestorPlantillasLoaded === 'undefined') {
        window._gestorPlantillasLoaded = true;

        var editor;
        var archivoCargado = null;
        var contenidoOriginal = """";
        var previewAbierto = false;
        var debounceTimer = null;

        function _initGestorPlantillas() {
            cargarLista();
            
            if (typeof require !== 'undefined' && typeof require.config === 'function') {
                _loadMonaco();
            } else {
                // Monaco loader aún no está listo, esperar a que cargue
                var checkInterval = setInterval(function() {
                    if (typeof require !== 'undefined' && typeof require.config === 'function') {
                        clearInterval(checkInterval);
                        _loadMonaco();
                    }
                }, 200);
                // Timeout de seguridad
                setTimeout(function() { clearInterval(checkI");
            WriteLiteral(@"nterval); }, 15000);
            }
        }

        function _loadMonaco() {
            require.config({ paths: { 'vs': 'https://cdnjs.cloudflare.com/ajax/libs/monaco-editor/0.40.0/min/vs' } });
            require(['vs/editor/editor.main'], function () {
                initMonaco();
            });
        }

        window.initMonaco = function() {
            var container = document.getElementById('monaco-container');
            if (!container) return;
            editor = monaco.editor.create(container, {
                value: '<!-- Selecciona una plantilla del panel izquierdo para empezar -->',
                language: 'html',
                theme: 'vs-dark',
                automaticLayout: true,
                fontSize: 14,
                minimap: { enabled: true },
                wordWrap: ""on""
            });
            
            editor.onDidChangeModelContent(function() {
                var btnG = document.getElementById('btnGuardar');
                var btnR = document.getElementB");
            WriteLiteral(@"yId('btnRestaurar');
                if (!btnG || !btnR) return;
                if(editor.getValue() !== contenidoOriginal && archivoCargado) {
                    btnG.classList.remove('btn-primary');
                    btnG.classList.add('btn-warning');
                    btnG.innerHTML = '<i class=""bi bi-floppy""></i> Guardar Cambios *';
                    btnR.disabled = false;
                } else {
                    btnG.classList.remove('btn-warning');
                    btnG.classList.add('btn-primary');
                    btnG.innerHTML = '<i class=""bi bi-floppy""></i> Guardar Plantilla (En Vivo)';
                    btnR.disabled = true;
                }

                if (previewAbierto) {
                    clearTimeout(debounceTimer);
                    debounceTimer = setTimeout(actualizarPreview, 500);
                }
            });
        };

        window.togglePreview = function() {
            previewAbierto = !previewAbierto;
            var mapC = document.getElementByI");
            WriteLiteral(@"d('monaco-container');
            var wrap = document.getElementById('preview-wrapper');
            var btnP = document.getElementById('btnPreview');
            if (!mapC || !wrap || !btnP) return;

            if(previewAbierto) {
                mapC.classList.remove('w-100');
                mapC.classList.add('w-50');
                wrap.classList.remove('d-none');
                wrap.classList.add('d-flex');
                btnP.classList.add('active');
                actualizarPreview();
            } else {
                mapC.classList.remove('w-50');
                mapC.classList.add('w-100');
                wrap.classList.remove('d-flex');
                wrap.classList.add('d-none');
                btnP.classList.remove('active');
            }
        };

        window.actualizarPreview = function() {
            if(!editor) return;
            var frame = document.getElementById('preview-frame');
            if (!frame) return;
            var content = editor.getValue();
            i");
            WriteLiteral(@"f (!content.includes('bootstrap')) {
                content = '<link href=""https://cdn.jsdelivr.net/npm/bootstrap@5.3.0/dist/css/bootstrap.min.css"" rel=""stylesheet"">' + content;
            }
            frame.srcdoc = content;
        };

        window.cargarLista = async function() {
            try {
                var div = document.getElementById('listaPlantillas');
                if (!div) return;
                div.innerHTML = '<div class=""text-center py-5 text-muted""><i class=""bi bi-hourglass-split d-block mb-2 fs-3""></i>Buscando...</div>';
                
                var res = await fetch('/api/SynoBex/api-plantillas/lista');
                var list = await res.json();
                div.innerHTML = '';
                
                if(!list || list.length === 0) {
                    div.innerHTML = '<div class=""alert alert-warning m-2 text-center small""><i class=""bi bi-exclamation-triangle d-block fs-4 mb-2""></i>Bóveda Vacía o Inaccesible<br>C:\\SynoBex\\Plantil");
            WriteLiteral(@"las</div>';
                    return;
                }
                
                list.forEach(function(archivo) {
                    var icon = archivo.toLowerCase().endsWith('.html') ? 'filetype-html text-orange' : 'file-earmark-code';
                    var item = document.createElement('div');
                    item.className = 'template-item shadow-sm';
                    item.id = 'item_' + archivo.replace('.','');
                    item.addEventListener('click', function() { cargarPlantilla(archivo); });
                    item.innerHTML = '<i class=""bi bi-' + icon + ' fs-4"" style=""color: #e34c26;""></i>'
                        + '<div class=""d-flex flex-column"">'
                        + '<strong style=""font-size: 0.9rem; color:#1e3a5f;""></strong>'
                        + '<small class=""text-muted"" style=""font-size: 0.7rem;"">Scriban Template</small>'
                        + '</div>'
                        + '<i class=""bi bi-chevron-right ms-auto text-muted opacity-50""></i>';
                    item.querySelector('strong').textContent = archivo;
                    div.appendChild(item);
                });
            } catch(e) {
                console.error(e);
    ");
            WriteLiteral(@"            if (typeof mostrarToast === 'function') mostrarToast(""Error al cargar lista de plantillas"", ""danger"");
            }
        };

        window.cargarPlantilla = async function(archivo) {
            if (!editor) {
                if (typeof Swal !== 'undefined') Swal.fire(""Espere"", ""El editor aún está cargando..."", ""info"");
                return;
            }

            if(archivoCargado && editor.getValue() !== contenidoOriginal) {
                if(!confirm(""Tienes cambios sin guardar. ¿Deseas descartarlos y abrir otro archivo?"")) return;
            }

            document.querySelectorAll('.template-item').forEach(function(el) { el.classList.remove('active'); });
            var clicked = document.getElementById('item_' + archivo.replace('.',''));
            if(clicked) clicked.classList.add('active');

            var lblActual = document.getElementById('lblArchivoActual');
            if (lblActual) lblActual.innerHTML = '<i class=""bi bi-cloud-arrow-down text-info me-2""></i>Descargand");
            WriteLiteral(@"o...';
            editor.setValue('<!-- Cargando código seguro desde Bóveda Central... -->');

            try {
                var res = await fetch('/api/SynoBex/api-plantillas/descargar?archivo=' + encodeURIComponent(archivo));
                if(!res.ok) throw new Error(await res.text());
                
                var data = await res.text();
                archivoCargado = archivo;
                contenidoOriginal = data;
                
                monaco.editor.setModelLanguage(editor.getModel(), archivo.endsWith('.css') ? 'css' : 'html');
                editor.setValue(data);

                if (lblActual) {
                    lblActual.innerHTML = '<i class=""bi bi-file-earmark-code text-primary me-2""></i>';
                    lblActual.appendChild(document.createTextNode(archivo));
                }
                var lblRuta = document.getElementById('lblRutaAbsoluta');
                if (lblRuta) lblRuta.innerText = 'C:\\SynoBex\\Plantillas\\' + archivo;
                var btnG = document.getElementById('btnGuardar');
                if (btnG) btnG.disabled =");
            WriteLiteral(@" false;
                var btnR = document.getElementById('btnRestaurar');
                if (btnR) btnR.disabled = true;
                var btnC = document.getElementById('btnClonar');
                if (btnC) btnC.disabled = false;
                
            } catch(e) {
                if (typeof mostrarToast === 'function') mostrarToast(""No se pudo cargar: "" + e.message, ""danger"");
                if (lblActual) lblActual.innerText = ""Error de Lectura"";
                archivoCargado = null;
            }
        };

        window.restaurar = function() {
            if(confirm(""¿Estás seguro de deshacer los cambios no guardados?"")) {
                editor.setValue(contenidoOriginal);
            }
        };

        window.guardarPlantilla = async function() {
            if(!archivoCargado || !editor) return;
            
            var btn = document.getElementById('btnGuardar');
            if (!btn) return;
            var originalHtml = btn.innerHTML;
            btn.innerHTML = 'Subiendo a Bóveda... <span class=""spinner-border");
            WriteLiteral(@" spinner-border-sm ms-2""></span>';
            btn.disabled = true;

            var nuevoContenido = editor.getValue();

            try {
                var res = await fetch('/api/SynoBex/api-plantillas/guardar', {
                    method: 'POST',
                    headers: { 'Content-Type': 'application/json' },
                    body: JSON.stringify({ nombre: archivoCargado, contenido: nuevoContenido })
                });

                if(res.ok) {
                    if (typeof mostrarToast === 'function') mostrarToast(""Plantilla Actualizada en Servidor de Producción."", ""success"");
                    contenidoOriginal = nuevoContenido;
                    btn.classList.remove('btn-warning');
                    btn.classList.add('btn-primary');
                    btn.innerHTML = '<i class=""bi bi-floppy""></i> Guardar Plantilla (En Vivo)';
                    var btnR = document.getElementById('btnRestaurar');
                    if (btnR) btnR.disabled = true;
                } e");
            WriteLiteral(@"lse {
                    throw new Error(await res.text());
                }
            } catch(e) {
                if (typeof Swal !== 'undefined') Swal.fire(""Error Crítico"", ""Escritura fallida: "" + e.message, ""error"");
                btn.innerHTML = originalHtml;
            } finally {
                btn.disabled = false;
            }
        };

        window.clonarPlantilla = async function() {
            if(!archivoCargado) return;
            var nuevoNombre = prompt(""Ingresa el nombre para la nueva copia (ej: Factura_V2.html)"", ""Copia_"" + archivoCargado);
            if(!nuevoNombre) return;
            
            try {
                var res = await fetch('/api/SynoBex/api-plantillas/clonar', {
                    method: 'POST',
                    headers: { 'Content-Type': 'application/json' },
                    body: JSON.stringify({ Origen: archivoCargado, Destino: nuevoNombre })
                });

                if(res.ok) {
                    if (typeof mostrarToas");
            WriteLiteral(@"t === 'function') mostrarToast('Plantilla clonada como ' + nuevoNombre, ""success"");
                    await cargarLista();
                    var finalName = nuevoNombre.endsWith('.html') ? nuevoNombre : nuevoNombre + '.html';
                    cargarPlantilla(finalName);
                } else {
                    throw new Error(await res.text());
                }
            } catch(e) {
                if (typeof Swal !== 'undefined') Swal.fire(""Error Crítico"", ""Clonación fallida: "" + e.message, ""error"");
            }
        };
    }

    // Auto-ejecutar: funciona tanto en carga directa como lazy-load
    if (document.readyState === 'loading') {
        document.addEventListener('DOMContentLoaded', function() { _initGestorPlantillas(); });
    } else {
        setTimeout(function() { _initGestorPlantillas(); }, 200);
    }
</script>
");
        }
        #pragma warning restore 1998
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
        #nullable disable
    }
}
#pragma warning restore 1591
