/*
 * Renders the monthly tax compliance file page for one entity and wires up its browser script. On
 * the server, ExecuteAsync writes the static markup and fills in the entity's name and a hidden
 * input holding its id from ViewBag. In the browser, cargarExpediente fetches the documents for
 * the chosen entity, year and month, and renderGrid draws one card per catalog entry. Each card
 * opens either the PDF viewer or the upload modal. Upload and delete share the hidden entity id
 * and the year and month selects, and both end by calling cargarExpediente so the grid reflects
 * the server's state.
 */
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_cumplimiento), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/cumplimiento.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #pragma warning disable 1591

        /// <summary>
        /// Registers the page under its view path, so the MVC view engine can resolve the view by
        /// that identifier.
        /// </summary>
        [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/cumplimiento.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class @Views_EnlaceComercialPro_cumplimiento : Microsoft.AspNetCore.Mvc.Razor.RazorPage<object>
    {
        /// <summary>
        /// Emits the page strictly in call order: each WriteLiteral or Write appends to the
        /// response, so reordering these calls reorders the HTML.
        /// </summary>
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
            // Sets the shared layout; this page's output becomes the layout's body and the Scripts
            // section below is handed to it.
            Layout = "~/Views/Shared/_Layout.cshtml";
            // Both keys are placed in ViewData so that other pages rendering in the same request
            // can read them, such as the title and which menu entry is active.
            ViewData["Title"] = "Expediente de Cumplimiento Fiscal";
            ViewData["MenuActivo"] = "Cumplimiento";
            // Styles for the document cards, status badges, deadline chip, wide PDF modal and drop
            // zone; the .dragover class is toggled by the drag handlers in the script.
            WriteLiteral("\r\n<style>\r\n    .card-doc { border: 1px solid #e2e8f0; transition: transform 0.2s, box-shadow 0.2s; cursor: pointer; border-radius: 12px; }\r\n    .card-doc:hover { transform: translateY(-3px); box-shadow: 0 10px 20px rgba(0,0,0,0.05); border-color: #3b82f6; }\r\n    .status-badge { font-size: 0.65rem; padding: 0.2rem 0.6rem; border-radius: 50px; text-transform: uppercase; font-weight: 800; }\r\n    .date-limit { color: #ef4444; font-weight: bold; background: #fee2e2; padding: 0.2rem 0.8rem; border-radius: 50px; font-size: 0.8rem; }\r\n    .modal-fullscreen-custom { max-width: 90%; margin: 1.75rem auto; }\r\n    .drag-zone { border: 2px dashed #cbd5e1; border-radius: 12px; padding: 2rem; text-align: center; background: #f8fafc; cursor: pointer; transition: all 0.2s; }\r\n    .drag-zone:hover, .drag-zone.dragover { border-color: #3b82f6; background: #eff6ff; }\r\n    .drag-zone i { font-size: 2.5rem; color: #94a3b8; transition: color 0.2s; }\r\n    .drag-zone:hover i, .drag-zone.dragover i { color: #3b82f6; }\r\n</style>\r\n\r\n");
            // Header and filter bar; the year and month selects call cargarExpediente on change,
            // so picking a period reloads the grid immediately.
            WriteLiteral(@"<div class=""container-fluid p-3"">
    <div class=""row mb-2 align-items-center"">
        <div class=""col-md-7"">
            <h4 class=""fw-bold m-0""><i class=""bi bi-shield-lock-fill text-primary me-2""></i> Cumplimiento Fiscal</h4>
        </div>
        <div class=""col-md-5 text-md-end"">
            <span class=""date-limit"" style=""font-size: 0.7rem;""><i class=""bi bi-alarm-fill me-1""></i> Límite: Día 5</span>
        </div>
    </div>

    <!-- Filtros Superiores -->
    <div class=""card border-0 shadow-sm mb-3"" style=""border-radius: 10px;"">
        <div class=""card-body p-2 d-flex align-items-center flex-wrap gap-2"">
            <div style=""min-width: 250px;"">
                <label class=""small fw-bold text-muted text-uppercase mb-1"">Entidad de Trabajo</label>
                <div class=""h5 fw-bold text-primary m-0"">");
            // Write HTML-encodes the dynamic value before output, so an entity name containing
            // markup shows as text; a null value writes nothing.
            Write(
#nullable restore
#line 34 "C:\EnlaceSuite\Views\EnlaceComercialPro\cumplimiento.cshtml"
                         ViewBag.NombreEntidad

#line default
#line hidden
#nullable disable
            );
            // Opens the hidden selEntidad input, which is the single place the script reads the
            // entity id from for loading, uploading and deleting.
            WriteLiteral("</div>\r\n                <input type=\"hidden\" id=\"selEntidad\"");
            // Starts the value attribute; exactly one value piece is written before
            // EndWriteAttribute, and that pairing must be kept or the attribute is left unclosed.
            BeginWriteAttribute("value", " value=\"", 2105, "\"", 2131, 1);
#nullable restore
#line 35 "C:\EnlaceSuite\Views\EnlaceComercialPro\cumplimiento.cshtml"
// Writes ViewBag.IdEntidad as the attribute value; passing false marks it as non-literal, so it is
// HTML-encoded.
WriteAttributeValue("", 2113, ViewBag.IdEntidad, 2113, 18, false);

#line default
#line hidden
#nullable disable
            // Closes the value attribute opened above, writing its closing quote.
            EndWriteAttribute();
            // Month options run 1 through 12 and are sent as those numbers in every request; March
            // is preselected, so the first load uses month 3 unless the user changes it.
            WriteLiteral(" />\r\n            </div>\r\n            <div>\r\n                <label class=\"small fw-bold text-muted text-uppercase mb-1\">Año</label>\r\n                <select id=\"selAnio\" class=\"form-select border-0 bg-light shadow-none\" onchange=\"cargarExpediente()\">\r\n                    <option value=\"2026\">2026</option>\r\n                    <option value=\"2025\">2025</option>\r\n                    <option value=\"2024\">2024</option>\r\n                </select>\r\n            </div>\r\n            <div>\r\n                <label class=\"small fw-bold text-muted text-uppercase mb-1\">Mes</label>\r\n                <select id=\"selMes\" class=\"form-select border-0 bg-light shadow-none\" onchange=\"cargarExpediente()\">\r\n                    <option value=\"1\">Enero</option>\r\n                    <option value=\"2\">Febrero</option>\r\n                    <option value=\"3\" selected>Marzo</option>\r\n                    <option value=\"4\">Abril</option>\r\n                    <option value=\"5\">Mayo</option>\r\n                    <option value=\"6\">Junio</option>\r\n              ");
            WriteLiteral(@"      <option value=""7"">Julio</option>
                    <option value=""8"">Agosto</option>
                    <option value=""9"">Septiembre</option>
                    <option value=""10"">Octubre</option>
                    <option value=""11"">Noviembre</option>
                    <option value=""12"">Diciembre</option>
                </select>
            </div>
            <div class=""ms-auto"">
                <button class=""btn btn-primary fw-bold px-4 py-2 shadow-sm"" style=""border-radius: 50px;"" onclick=""cargarExpediente()"">
                    <i class=""bi bi-arrow-clockwise me-2""></i> Refrescar Estatus
                </button>
            </div>
        </div>
    </div>

    <!-- Grid de Documentos -->
    <h5 class=""fw-bold mb-3""><i class=""bi bi-folder2-open text-primary me-2""></i> Documentos del Periodo</h5>
    <div class=""row g-4"" id=""gridDocumentos"">
        <!-- Render dinámico aquí -->
    </div>
</div>

<!-- Modal para Subir Documento -->
<div class=");
            // Upload modal: clicking the drop zone forwards to the hidden file input, whose change
            // event updates the label. The submit button calls ejecutarCarga, which reads the file
            // from that same input.
            WriteLiteral(@"""modal fade"" id=""modalUploadDoc"" tabindex=""-1"" aria-hidden=""true"">
    <div class=""modal-dialog modal-dialog-centered"">
        <div class=""modal-content border-0 shadow-lg"" style=""border-radius: 15px;"">
            <div class=""modal-header bg-primary text-white py-3 border-0"">
                <h5 class=""modal-title fw-bold"" id=""lblTitleModal"">Subir Archivo</h5>
                <button type=""button"" class=""btn-close btn-close-white"" data-bs-dismiss=""modal""></button>
            </div>
            <div class=""modal-body p-4"">
                <div class=""mb-4 text-center"">
                    <p class=""text-muted small"">Cargue el documento correspondiente al periodo seleccionado.</p>
                </div>
                <div class=""mb-3"">
                    <div class=""drag-zone"" id=""dragZone"" onclick=""document.getElementById('fileDoc').click()"">
                        <i class=""bi bi-cloud-arrow-up-fill mb-2 d-block""></i>
 ");
            WriteLiteral(@"                       <span class=""fw-bold d-block mb-1 text-dark"">Haz clic aquí o arrastra tu PDF</span>
                        <small class=""text-muted"" id=""lblFileName"">Solo archivos .pdf</small>
                    </div>
                    <input type=""file"" id=""fileDoc"" class=""d-none"" accept="".pdf"" onchange=""actualizarNombreArchivo()"">
                </div>
                <div class=""d-grid mt-4"">
                    <button class=""btn btn-primary btn-lg fw-bold"" onclick=""ejecutarCarga()"" style=""border-radius: 12px;"">Envíar al Despacho / Sistema</button>
                </div>
            </div>
        </div>
    </div>
</div>
<!-- Modal Visor PDF -->
<div class=""modal fade"" id=""modalPdfViewer"" tabindex=""-1"" aria-hidden=""true"">
    <div class=""modal-dialog modal-fullscreen-custom modal-dialog-centered"" style=""height: 90vh;"">
        <div class=""modal-content border-0 shadow-lg h-100"" style=""border-radius: 15p");
            // PDF viewer modal; the iframe stays empty until verDocumentoPdf sets its src.
            WriteLiteral("x; overflow: hidden;\">\r\n            <div class=\"modal-header bg-dark text-white py-2 border-0\">\r\n                <h6 class=\"modal-title fw-bold\" id=\"lblPdfTitle\"><i class=\"bi bi-file-earmark-pdf-fill text-danger me-2\"></i> Visor de Documento</h6>\r\n                <button type=\"button\" class=\"btn-close btn-close-white\" data-bs-dismiss=\"modal\"></button>\r\n            </div>\r\n            <div class=\"modal-body p-0 h-100 bg-light\">\r\n                <iframe id=\"pdfFrame\" style=\"width: 100%; height: 100%; border: none;\"></iframe>\r\n            </div>\r\n        </div>\r\n    </div>\r\n</div>\r\n\r\n");
            // Registers the Scripts section; the markup above must already be in the page when
            // this script runs, because its top-level code looks up dragZone, fileDoc and
            // lblFileName right away.
            DefineSection("Scripts", async() => {
                // CAT_DOCS fixes which cards appear and in what order. There are seventeen
                // entries, and each id is matched case-insensitively against a document's
                // TipoDocumento.
                WriteLiteral(@"
    <script>
        const CAT_DOCS = [
            { id: ""SAT"", label: ""Opinión SAT"", icon: ""bi-shield-check"" },
            { id: ""IMSS"", label: ""Opinión IMSS"", icon: ""bi-heart-pulse"" },
            { id: ""INFONAVIT"", label: ""Opinión INFONAVIT"", icon: ""bi-house-check"" },
            { id: ""CONSTANCIA"", label: ""Constancia SAT"", icon: ""bi-card-list"" },
            { id: ""IVA"", label: ""Acuse IVA"", icon: ""bi-receipt"" },
            { id: ""PAGO_IVA"", label: ""Comprobante Pago IVA"", icon: ""bi-bank"" },
            { id: ""ISR"", label: ""Acuse ISR"", icon: ""bi-cash-coin"" },
            { id: ""PAGO_ISR"", label: ""Comprobante Pago ISR"", icon: ""bi-bank"" },
            { id: ""ISR_SALARIOS"", label: ""Acuse ISR Salarios"", icon: ""bi-people"" },
            { id: ""PAGO_ISR_SALARIOS"", label: ""Pago ISR Salarios"", icon: ""bi-bank"" },
            { id: ""ISR_RETENIDO"", label: ""Acuse ISR Retenido"", icon: ""bi-bank"" },
            { id: ""PAGO_ISR_RETENIDO"", label: ""Pago ");
                // _tipoActual carries the card type from prepararCarga to ejecutarCarga.
                // _docsCargados holds the last server response that renderGrid reads. escaparHtml
                // replaces &, <, >, double and single quotes with entities, turning a<b into
                // a&lt;b.
                WriteLiteral(@"ISR Retenido"", icon: ""bi-bank"" },
            { id: ""IVA_RETENIDO"", label: ""Acuse IVA Retenido"", icon: ""bi-bank2"" },
            { id: ""PAGO_IVA_RETENIDO"", label: ""Pago IVA Retenido"", icon: ""bi-bank"" },
            { id: ""ISN"", label: ""Impuesto S/ Nómina"", icon: ""bi-person-badge"" },
            { id: ""PAGO_ISN"", label: ""Pago ISN"", icon: ""bi-bank"" },
            { id: ""PAGO_CLIENTE"", label: ""Comprobante Pago Cliente"", icon: ""bi-person-check-fill"" }
        ];

        let _tipoActual = '';
        let _docsCargados = [];

        function escaparHtml(valor) {
            return String(valor).replace(/[&<>""']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '""': '&quot;', ""'"": '&#39;' })[c]);
        }

        document.addEventListener('DOMContentLoaded', () => {
            cargarExpediente();
        });

        async function cargarExpediente() {
            const id = document.getElementById('selEntidad').value;
            const anio = document.getElementById('selAnio').value;
            const mes = document.getElementById(");
                // Any non-OK status or thrown error clears _docsCargados and still re-renders, so
                // the grid always shows the full catalog, with every card Pendiente when nothing
                // was loaded.
                WriteLiteral(@"'selMes').value;
            
            try {
                const res = await fetch(`/api/EnlaceComercialPro/expediente-mensual/${id}/${anio}/${mes}`);
                if (res.ok) {
                    _docsCargados = await res.json();
                } else {
                    _docsCargados = [];
                }
                renderGrid();
            } catch (e) { 
                console.error(e);
                _docsCargados = [];
                renderGrid();
            }
        }

        function renderGrid() {
            const container = document.getElementById('gridDocumentos');
            container.innerHTML = '';
            
            CAT_DOCS.forEach(cat => {
                const doc = _docsCargados.find(d => (d.TipoDocumento || """").trim().toUpperCase() === cat.id.toUpperCase());
                
                let statusHtml = `<span class=""status-badge bg-secondary opacity-50 text-white"">Pendiente</span>`;
                if (doc) {
                    if (doc.Estatus === 'POSITIVO') statusHtml = `<span class=""status-badge bg-success text-white"">Cumple <i class=""bi");
                // Status choice: no matching document gives Pendiente, POSITIVO gives Cumple, and
                // NEGATIVO gives No Cumple. Any other Estatus, including a missing one, shows En
                // Revisión. The comparison is exact and case-sensitive. Only the first document
                // whose trimmed, upper-cased type matches is used, so " iva " fills the IVA card.
                // Server documents with types outside the catalog are not shown.
                WriteLiteral(@" bi-check-circle-fill ms-1""></i></span>`;
                    else if (doc.Estatus === 'NEGATIVO') statusHtml = `<span class=""status-badge bg-danger text-white"">No Cumple <i class=""bi bi-x-circle-fill ms-1""></i></span>`;
                    else statusHtml = `<span class=""status-badge bg-warning text-dark"">En Revisión <i class=""bi bi-clock-history ms-1""></i></span>`;
                }
                
                let fechaTxt = 'Sin archivo cargado';
                if (doc && doc.FechaCarga) {
                    try {
                        const d = new Date(doc.FechaCarga);
                        fechaTxt = `Cargado: ${d.toLocaleDateString()}`;
                    } catch(e) { fechaTxt = 'Cargado'; }
                }

                const deleteBtn = doc 
                    ? `<button class=""btn btn-link btn-eliminar text-danger p-0 position-absolute top-0 e");
                // The delete button is only rendered for cards that have a document. It passes the
                // catalog id, not the server's type text, as the type to delete.
                WriteLiteral(@"nd-0 m-2"" title=""Eliminar documento"" onclick=""eliminarArchivo(event, '${cat.id}')"">
                         <i class=""bi bi-trash-fill""></i>
                       </button>` 
                    : '';

                const card = document.createElement('div');
                card.className = ""col-6 col-md-3 col-lg-2"";
                card.innerHTML = `
                    <div class=""card-doc h-100 p-2 bg-white position-relative"">
                        ${deleteBtn}
                        <div class=""mb-2"">
                             ${statusHtml}
                        </div>
                        <div class=""text-center"">
                            <i class=""bi ${cat.icon} fs-4 text-primary opacity-75 mb-1 d-block""></i>
                            <div class=""fw-bold mb-0 text-truncate"" style=""font-size: 0.75rem;"">${cat.label}</div>
                            <p class=""text-muted mb-0"" st");
                // The Subir footer is shown only on empty cards. In the click handler, a click
                // inside the delete button is ignored so the viewer does not open behind the
                // confirmation. eliminarArchivo also stops propagation. A loaded card opens the
                // viewer with RutaArchivo, or an empty path if it is missing; an empty card opens
                // the upload modal for that type.
                WriteLiteral(@"yle=""font-size: 0.65rem;"">${fechaTxt}</p>
                        </div>
                        ${!doc ? `<div class=""mt-2 text-primary fw-bold text-center border-top pt-1"" style=""font-size: 0.65rem;""><i class=""bi bi-cloud-arrow-up""></i> Subir</div>` : ''}
                    </div>`;
                card.querySelector('.card-doc').addEventListener('click', (event) => {
                    if (doc) {
                        if (event.target.closest('.btn-eliminar')) return;
                        verDocumentoPdf(doc.RutaArchivo || """", cat.label);
                    } else {
                        prepararCarga(cat.id, cat.label);
                    }
                });
                container.appendChild(card);
            });
        }

        async function eliminarArchivo(e, tipo) {
            e.stopPropagation();
            
            const confirmacion = await Swal.fire({
                title: '¿Eliminar documento?',
                text: 'El documento se borrará permanentemente.',
                icon: 'warning',
                showCancelButton: true,
                confirmButtonColor: '#d33',
                confirmButtonText: 'Sí, Eliminar',
                cancelButtonText: 'Cancelar'
            });
            
            if (confirmacion.isConfirmed) {
                try {
                    const idProvee = document.getEleme");
                // After the user confirms, the entity, year, month and type are sent as query
                // parameters of a DELETE request. On success the grid is reloaded. On failure the
                // response body text is shown, or a fixed message if the body is empty. A network
                // error shows a separate communication message.
                WriteLiteral(@"ntById('selEntidad').value;
                    const anio = document.getElementById('selAnio').value;
                    const mes = document.getElementById('selMes').value;
                    
                    // Se envía un PIN vacío ya que la validación está deshabilitada en el servidor
                    const resp = await fetch(`/api/EnlaceComercialPro/eliminar-documento-fiscal?idProvee=${idProvee}&anio=${anio}&mes=${mes}&tipo=${tipo}&pin=`, { method: 'DELETE' });
                    
                    if (resp.ok) {
                        Swal.fire('Eliminado', 'El documento se borró con éxito.', 'success');
                        cargarExpediente();
                    } else {
                        const msg = await resp.text();
                        Swal.fire({ title: 'Error', text: msg || 'No se pudo eliminar el documento.', icon: 'error' });
                    }
                } catch (ex) {
                    Swal.fire('Error', 'Fallo en la comunicación con el servidor.', 'error');
                }
            }
        }

        // Eventos Drag & Drop
        const dragZone = document.g");
                // All four drag events cancel their default so that a dropped file is not opened
                // by the browser in place of the page. The dragover class is added on enter and
                // over, and removed on leave and drop.
                WriteLiteral(@"etElementById('dragZone');
        const fileInput = document.getElementById('fileDoc');
        const lblFileName = document.getElementById('lblFileName');

        ['dragenter', 'dragover', 'dragleave', 'drop'].forEach(eventName => {
            dragZone.addEventListener(eventName, preventDefaults, false);
        });

        function preventDefaults(e) {
            e.preventDefault();
            e.stopPropagation();
        }

        ['dragenter', 'dragover'].forEach(eventName => {
            dragZone.addEventListener(eventName, () => dragZone.classList.add('dragover'), false);
        });

        ['dragleave', 'drop'].forEach(eventName => {
            dragZone.addEventListener(eventName, () => dragZone.classList.remove('dragover'), false);
        });

        dragZone.addEventListener('drop', handleDrop, false);

        function handleDrop(e) {
            const dt = e.dataTransfer;
            const files = dt.files;
            if (files && files.length > 0) {
                fileInput.files = files;
                actualizarNombreArchivo();
            }
        }

        function actualizarNomb");
                // handleDrop copies the dropped FileList into the hidden input, so dropped and
                // picked files reach ejecutarCarga the same way. Only files[0] is ever used. The
                // label escapes the file name and shows the size in KB to one decimal: 2,560,000
                // bytes gives 2500.0 KB.
                WriteLiteral(@"reArchivo() {
            if (fileInput.files && fileInput.files.length > 0) {
                const f = fileInput.files[0];
                lblFileName.innerHTML = `<span class=""text-primary fw-bold"">${escaparHtml(f.name)}</span> (${(f.size / 1024).toFixed(1)} KB)`;
                dragZone.querySelector('i').className = ""bi bi-file-earmark-pdf-fill text-danger mb-2 d-block"";
            }
        }

        function verDocumentoPdf(ruta, titulo) {
            document.getElementById('lblPdfTitle').innerHTML = `<i class=""bi bi-file-earmark-pdf-fill text-danger me-2""></i> ${titulo}`;
            const pdfFrame = document.getElementById('pdfFrame');
            pdfFrame.src = '/api/EnlaceComercialPro/ver-archivo?ruta=' + encodeURIComponent(ruta) + '#toolbar=0&navpanes=0';
            new bootstrap.Modal(document.getElementById('modalPdfViewer')).show();
        }

        function prepararCarga(tipo, label) {
            _tipoActual = tipo;
            document.getElementById('lblTitleModal').innerText = `Subi");
                // verDocumentoPdf URL-encodes the path and adds a #toolbar=0&navpanes=0 fragment,
                // which PDF viewers read to hide their toolbar and side panel. prepararCarga
                // records the type, then clears the input, label and icon so a file chosen for one
                // card is not sent for another.
                WriteLiteral(@"r: ${label}`;
            fileInput.value = ""; // Reset file
            lblFileName.innerText = ""Solo archivos .pdf"";
            dragZone.querySelector('i').className = ""bi bi-cloud-arrow-up-fill mb-2 d-block"";
            new bootstrap.Modal(document.getElementById('modalUploadDoc')).show();
        }

        async function ejecutarCarga() {
            const file = fileInput.files[0];
            if (!file) return Swal.fire('Error', 'Seleccione un archivo', 'error');

            const id = document.getElementById('selEntidad').value;
            const anio = document.getElementById('selAnio').value;
            const mes = document.getElementById('selMes').value;

            const formData = new FormData();
            formData.append('idProvee', id);
            formData.append('anio', anio);
            formData.append('mes', mes);
            formData.append('tipo', _tipoActual);
            formData.append('archivo', file);

            Swal.fire({ title: 'Car");
                // With no file chosen, ejecutarCarga shows an error and sends nothing. Otherwise
                // it posts multipart form data with the fields idProvee, anio, mes, tipo and
                // archivo. The loading dialog cannot be dismissed by clicking outside it; it stays
                // until the result dialog replaces it. On success, if the hidden id is still "0"
                // and the response carries realId, that id is stored so later loads and deletes
                // target the entity the server returned.
                WriteLiteral(@"gando archivo...', allowOutsideClick: false, didOpen: () => { Swal.showLoading(); } });

            try {
                const r = await fetch('/api/EnlaceComercialPro/subir-documento-fiscal', { method: 'POST', body: formData });
                if (r.ok) {
                    const data = await r.json();
                    Swal.fire({ title: 'Éxito', text: data.mensaje || 'Documento guardado y validado correctamente.', icon: 'success' });
                    bootstrap.Modal.getInstance(document.getElementById('modalUploadDoc')).hide();
                    
                    // Si el servidor nos devolvió el ID real, lo sincronizamos en la vista
                    if (data.realId && document.getElementById('selEntidad').value == ""0"") {
                        document.getElementById('selEntidad').value = data.realId;
                    }

                    cargarExpediente();
                } else {
                    const errorData = await r.json().catch(() => ({ mensaje: 'Fallo al subir el archivo.' }));
                    Swal.fire({");
                // If the error body is not JSON, a fixed message is used instead. The message is
                // escaped before being placed in the dialog's HTML, and the box allows text
                // selection so it can be copied.
                WriteLiteral(@"
                        title: 'Error de Validación',
                        html: `<div style=""user-select: text; border: 1px dashed #ccc; padding: 10px; background: #f9f9f9; border-radius: 5px;"">${escaparHtml(errorData.mensaje || 'Error desconocido.')}</div>`,
                        icon: 'error'
                    });
                }
            } catch (e) { 
                Swal.fire('Error', 'No se pudo conectar con el servidor para la carga.', 'error'); 
            }
        }


    </script>
");
            }
            );
        }
        #pragma warning restore 1998
        /// <summary>
        /// These helper properties are injected before ExecuteAsync runs; the default! initializers
        /// only satisfy nullability until injection sets them.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
