#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_Productos), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/Productos.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;
    using global::System;
    using global::System.Threading.Tasks;
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/Productos.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_EnlaceComercialPro_Productos : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            ViewData["Title"] = "Catálogo de Productos";
            ViewData["MenuActivo"] = "Inventarios";
            ViewData["Subtitle"] = "Administra tus productos y consulta existencias en tiempo real desde BriteVex.";
            Layout = "~/Views/Shared/_Layout.cshtml";
            WriteLiteral("\r\n");
            DefineSection("HeaderActions", async() => {
                WriteLiteral(@"
    <div class=""d-flex gap-2 align-items-center"">
        <span id=""conteoProductos"" class=""badge bg-light text-dark fw-bold me-2 shadow-sm rounded-pill px-3 py-2"" style=""font-size: 0.75rem;"">
            ...
        </span>
        <button class=""btn btn-outline-light btn-sm fw-bold shadow-sm d-flex align-items-center gap-2 rounded-2 border border-light border-opacity-25"" onclick=""cargarProductos()"">
            <i class=""bi bi-arrow-clockwise""></i> Listado
        </button>
        <div class=""input-group input-group-sm bg-white shadow-sm"" style=""width: 300px; border-radius: 8px; overflow: hidden; border: 1px solid rgba(0,0,0,0.1);"">
            <span class=""input-group-text bg-white border-0 text-muted""><i class=""bi bi-search""></i></span>
            <input type=""text"" id=""busquedaProducto"" class=""form-control border-0 shadow-none"" placeholder=""Buscar por código o nombre..."" onkeyup=""filtrarProductos()"">
        </div>
        <button class=""btn btn-primary btn-sm fw-bold shadow-sm d-flex align-items-center gap-2 rounded-2"" onclick=""abrirModalProducto()"">
            <i class=""bi bi-plus-lg""></i> Nuevo Producto
        </button>
    </div>
");
            }
            );
            WriteLiteral("\r\n<div class=\"container-fluid py-2 px-3\">\n    <div class=\"card shadow-sm border-0\">\n        <div class=\"card-body p-0\">\n            <div class=\"table-responsive\" id=\"scrollProductos\">\n                <table class=\"table table-sm table-hover align-middle mb-0 tabla-grid\" id=\"tablaProductos\">\n                    <thead>\n                        <tr>\n                            <th style=\"width:100px;\">Clave SAT</th>\n                            <th style=\"width:55px;\" class=\"text-center\">ID</th>\n                            <th style=\"width:55px;\">AltID</th>\n                            <th style=\"min-width:280px;\">Producto</th>\n                            <th style=\"width:140px;\">Familia</th>\n                            <th style=\"width:100px;\" class=\"text-end\">Precio Lista</th>\n                            <th style=\"width:80px;\" class=\"text-center\">Existencia</th>\n                            <th style=\"width:70px;\" class=\"text-center\">Acc.</th>\n                        </tr>\n                    </thead>\n          " +
                "          <tbody id=\"listaProductosBody\">\n                        <tr>\n                            <td colspan=\"8\" class=\"text-center py-4\">\n                                <div class=\"spinner-border text-primary spinner-border-sm me-2\"></div>\n                                Obteniendo catálogo de BriteVex...\n                            </td>\n                        </tr>\n                    </tbody>\n                </table>\n            </div>\n        </div>\n    </div>\n</div>\r\n\r\n<!-- MODAL PRODUCTO -->\r\n<div class=\"modal fade\" id=\"modalProducto\" tabindex=\"-1\" aria-hidden=\"true\">\r\n    <div class=\"modal-dialog modal-dialog-centered\">\r\n        <div class=\"modal-content border-0 shadow-lg\">\r\n            <div class=\"modal-header bg-dark text-white\">\r\n                <h5 class=\"modal-title\" id=\"tituloModal\">Nuevo Producto</h5>\r\n                <button type=\"button\" class=\"btn-close btn-close-white\" data-bs-dismiss=\"modal\" aria-label=\"Close\"></button>\r\n            </div>\r\n            <div class=\"modal-body p-4\">\r\n  " +
                "              <form id=\"formProducto\">\r\n                    <div class=\"mb-3\">\r\n                        <label class=\"form-label fw-bold small text-uppercase\">Código / SKU</label>\r\n                        <input type=\"text\" class=\"form-control\" id=\"prodCodigo\" placeholder=\"Ej: PROD-001\" required>\r\n                    </div>\r\n                    <div class=\"mb-3\">\r\n                        <label class=\"form-label fw-bold small text-uppercase\">Nombre del Producto</label>\r\n                        <input type=\"text\" class=\"form-control\" id=\"prodNombre\" placeholder=\"Descripción completa\" required>\r\n                    </div>\r\n                    <div class=\"row\">\r\n                        <div class=\"col-md-6 mb-3\">\r\n                            <label class=\"form-label fw-bold small text-uppercase\">Precio de Lista</label>\r\n                            <div class=\"input-group\">\r\n                                <span class=\"input-group-text\">$</span>\r\n                                <input type=\"number\" class=\"form-co" +
                "ntrol\" id=\"prodPrecio\" step=\"0.01\" value=\"0.00\">\r\n                            </div>\r\n                        </div>\r\n                        <div class=\"col-md-6 mb-3\">\r\n                            <label class=\"form-label fw-bold small text-uppercase\">Familia</label>\r\n                            <select class=\"form-select\" id=\"prodFamilia\">\r\n                                <option value=\"0\">Sin Familia</option>\r\n                            </select>\r\n                        </div>\r\n                    </div>\r\n                    <div class=\"row\">\r\n                        <div class=\"col-md-6 mb-3\">\r\n                            <label class=\"form-label fw-bold small text-uppercase\">Clave SAT</label>\r\n                            <div class=\"input-group\">\r\n                                <input type=\"text\" class=\"form-control\" id=\"prodClaveSat\" placeholder=\"Ej: 50131600\">\r\n                                <button class=\"btn btn-outline-primary\" type=\"button\" onclick=\"sugerirClaveSatIA()\" title=\"Sugerir con IA\">" +
                "\r\n                                    <i class=\"bi bi-robot\"></i>\r\n                                </button>\r\n                            </div>\r\n                        </div>\r\n                        <div class=\"col-md-6 mb-3\">\r\n                            <label class=\"form-label fw-bold small text-uppercase\">Clave Unidad</label>\r\n                            <input type=\"text\" class=\"form-control\" id=\"prodClaveUnidad\" placeholder=\"Ej: XBX\">\r\n                        </div>\r\n                    </div>\r\n                    <div class=\"row mt-2\">\r\n                        <div class=\"col-md-6\">\r\n                            <div class=\"form-check form-switch\">\r\n                                <input class=\"form-check-input\" type=\"checkbox\" id=\"prodDisponible\" checked>\r\n                                <label class=\"form-check-label fw-bold small text-uppercase\" for=\"prodDisponible\">Disponible venta</label>\r\n                            </div>\r\n                        </div>\r\n                        <div class=\"col" +
                "-md-6\">\r\n                            <div class=\"form-check form-switch\">\r\n                                <input class=\"form-check-input\" type=\"checkbox\" id=\"prodVentaNegativo\">\r\n                                <label class=\"form-check-label fw-bold small text-uppercase\" for=\"prodVentaNegativo\">Venta en negativo</label>\r\n                            </div>\r\n                        </div>\r\n                    </div>\r\n                </form>\r\n            </div>\r\n            <div class=\"modal-footer bg-light border-0\">\r\n                <button type=\"button\" class=\"btn btn-link text-muted\" data-bs-dismiss=\"modal\">Cancelar</button>\r\n                <button type=\"button\" class=\"btn btn-primary px-4\" onclick=\"guardarProducto()\">\r\n                    <i class=\"bi bi-save me-2\"></i> Guardar en BriteVex\r\n                </button>\r\n            </div>\r\n        </div>\r\n    </div>\r\n</div>\r\n\r\n<style>\n    #scrollProductos { max-height: calc(100vh - 130px); overflow-y: auto; scrollbar-width: thin; }\n    .tabla-grid { font-siz" +
                "e: 0.78rem; border-collapse: collapse; }\n    .tabla-grid thead th {\n        position: sticky; top: 0; z-index: 10;\n        background: #2c3e50 !important; color: #fff !important;\n        font-size: 0.72rem; font-weight: 700; text-transform: uppercase;\n        letter-spacing: 0.3px; padding: 6px 8px !important;\n        border-bottom: 2px solid #1a252f; white-space: nowrap;\n    }\n    .tabla-grid tbody td {\n        padding: 4px 8px !important; border-bottom: 1px solid #e9ecef;\n        white-space: nowrap; overflow: hidden; text-overflow: ellipsis;\n        max-width: 300px; vertical-align: middle;\n    }\n    .tabla-grid tbody tr { cursor: pointer; transition: background 0.1s; }\n    .tabla-grid tbody tr:nth-child(even) { background: #f8f9fa; }\n    .tabla-grid tbody tr:hover { background: #dbeafe !important; }\n    .col-id { font-weight: 600; color: #6b7280; font-size: 0.72rem; }\n    .col-precio { font-family: \'Consolas\', monospace; font-size: 0.75rem; }\n    .btn-action { width: 24px; height: 24px; padding: 0; displa" +
                "y: inline-flex; align-items: center; justify-content: center; border-radius: 4px; font-size: 0.7rem; }\n</style>\r\n\r\n");
            DefineSection("Scripts", async() => {
                WriteLiteral(@"
    <script>
        let productosData = [];

        function escHtml(v) {
            return String(v ?? '').replace(/[&<>""']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '""': '&quot;', ""'"": '&#39;' })[c]);
        }

        function jsArg(v) {
            return escHtml(JSON.stringify(String(v)));
        }

        document.addEventListener('DOMContentLoaded', function() {
            cargarProductos();
            cargarFamilias();
        });



        async function cargarProductos() {
            const body = document.getElementById(""listaProductosBody"");
            body.innerHTML = `
                <tr>
                    <td colspan=""7"" class=""text-center py-5"">
                        <div class=""spinner-border text-primary"" role=""status""></div>
                        <p class=""mt-2 mb-0 text-muted"">Cargando catálogo...</p>
                    </td>
                </tr>
            `;

            try {
                const response = await fetch(""productos/lista"");
                if (!response.ok) throw new Error(`${response.statusText} (${response.status})`);
                const data = await response.json();
                productosData = data;
                renderizarTabla(data);
            } catch (err) {
       ");
                WriteLiteral(@"         console.error(""Error cargando productos:"", err);
                body.innerHTML = `<tr><td colspan=""8"" class=""text-center py-5 text-danger""><i class=""bi bi-exclamation-triangle-fill""></i> Error al cargar productos: ${escHtml(err.message)}</td></tr>`;
            }
        }

        function renderizarTabla(data) {
            const fmt = (v) => v ? parseFloat(v).toLocaleString('es-MX', {minimumFractionDigits:2, maximumFractionDigits:2}) : '0.00';
            let html = '';
            data.forEach(p => {
                const stockColor = p.Existencia > 0 ? 'success' : (p.Existencia == 0 ? 'secondary' : 'danger');
                const args = `${jsArg(p.AltId)}, ${jsArg(p.Nombre || '')}, ${p.Precio}, ${jsArg(p.Familia || '')}, ${jsArg(p.ClaveSat || '')}, ${jsArg(p.UnidadSat || '')}, ${p.Disponible}, ${p.VentaNegativo}`;
                html += `
                    <tr ondblclick=""abrirModalProducto(${args})"" title=""Doble clic ");
                WriteLiteral(@"para editar"">
                        <td class=""font-monospace text-muted"" style=""font-size:0.72rem;"">${escHtml(p.ClaveSat || '---')}</td>
                        <td class=""text-center col-id"">${escHtml(p.IdProducto)}</td>
                        <td class=""text-muted"" style=""font-size:0.72rem;"">#${escHtml(p.AltId)}</td>
                        <td class=""fw-semibold text-dark"">${escHtml(p.Nombre)}</td>
                        <td class=""text-muted"" style=""font-size:0.72rem;"">${escHtml(p.Familia || '---')}</td>
                        <td class=""text-end col-precio fw-bold"">$${fmt(p.Precio)}</td>
                        <td class=""text-center"" id=""stock-${escHtml(p.AltId)}""><span class=""fw-bold text-${stockColor}"" style=""font-size:0.75rem;"">${escHtml(p.Existencia)}</span></td>
                        <td class=""text-center text-nowrap"">
                            <button class=""btn btn-action btn-outline-info me-1"" onclick=""event.stopPropagation(); abrirModalProducto(${args}); setTimeout(sugerirClaveSatIA, 400);"" title=""IA SAT""><i class=""bi bi-robot""></i></button>");
                WriteLiteral(@"
                            <button class=""btn btn-action btn-outline-primary"" onclick=""event.stopPropagation(); abrirModalProducto(${args})"" title=""Editar""><i class=""bi bi-pencil-square""></i></button>
                        </td>
                    </tr>
                `;
            });
            document.getElementById('listaProductosBody').innerHTML = html || '<tr><td colspan=""8"" class=""text-center py-4 text-muted"">No se encontraron productos.</td></tr>';
            document.getElementById('conteoProductos').innerText = `${data.length} productos`;
        }

        function filtrarProductos() {
            let term = document.getElementById(""busquedaProducto"").value.toLowerCase();
            let filtrados = productosData.filter");
                WriteLiteral(@"(p => 
                (p.Nombre && p.Nombre.toLowerCase().includes(term)) || 
                (p.IdProducto && p.IdProducto.toString().includes(term)) ||
                (p.AltId && p.AltId.toString().includes(term))
            );
            renderizarTabla(filtrados);
        }

        async function consultarStock(codigo) {
            if (!codigo || codigo === 'S/C') return;
            
            const container = document.getElementById(`stock-${codigo}`);
            container.innerHTML = '<div class=""spinner-border spinner-border-sm text-info"" role=""status""></div>';
            
            try {
                const response = await fetch(`productos/existencia?codigo=${codigo}`);
                const res = await response.json();
                if (res.success) {
                    let color = res.existencia > 0 ? ""success"" : (res.existencia == 0 ? ""secondary"" : ""danger"");
                    container.innerHTML = `<span class=""badge bg-${color}-subtle text-${color} border ");
                WriteLiteral(@"border-${color} badge-stock"">${escHtml(res.existencia)} unidades</span>`;
                } else {
                    container.innerHTML = '<i class=""bi bi-x-circle text-danger"" title=""Error""></i>';
                }
            } catch (err) {
                container.innerHTML = '<i class=""bi bi-x-circle text-danger"" title=""Offline""></i>';
            }
        }

        async function cargarFamilias() {
            try {
                const response = await fetch(""productos/familias"");
                const data = await response.json();
                let html = '<option value=""0"">Sin Familia</option>';
                data.forEach(f => {
                    html += `<option value=""${escHtml(f.ProductCategoryID)}"">${escHtml(f.CategoryName)}</option>`;
                });
                document.getElementById(""prodFamilia"").innerHTML = html;
            } catch (err) {
                console.error(""Error familias:"", err);
            }
        }

        function abrirModalProducto(codigo = '', nombre");
                WriteLiteral(@" = '', precio = 0, familia = '', claveSat = '', claveUnidad = '', disponible = 1, ventaNegativo = 0) {
            document.getElementById(""tituloModal"").innerText = codigo ? ""Editar Producto"" : ""Nuevo Producto"";
            document.getElementById(""prodCodigo"").value = codigo;
            document.getElementById(""prodCodigo"").readOnly = !!codigo;
            document.getElementById(""prodNombre"").value = nombre;
            document.getElementById(""prodPrecio"").value = precio;
            document.getElementById(""prodClaveSat"").value = claveSat;
            document.getElementById(""prodClaveUnidad"").value = claveUnidad;
            document.getElementById(""prodDisponible"").checked = disponible === 1;
            document.getElementById(""prodVentaNegativo"").checked = ventaNegativo === 1;
            
            const familiaSelect = document.getElementById(""prodFamilia"");
            familiaSelect.value = ""0"";
            if (familia) {
                Array.from(familiaSelect.options).forEach(opt => {
                    if (opt.tex");
                WriteLiteral(@"t === familia) opt.selected = true;
                });
            } else {
                familiaSelect.value = ""0"";
            }

            const modal = new bootstrap.Modal(document.getElementById('modalProducto'));
            modal.show();
        }

        async function sugerirClaveSatIA() {
            const nombre = document.getElementById(""prodNombre"").value;
            if (!nombre) {
                Swal.fire('Atención', 'Primero escribe el Nombre del Producto para que la IA pueda analizarlo.', 'warning');
                return;
            }

            const btn = document.querySelector('button[onclick=""sugerirClaveSatIA()""]');
            const originalIcon = btn.innerHTML;
            btn.innerHTML = '<span class=""spinner-border spinner-border-sm""></span>';
            btn.disabled = true;

            try {
                const response = await fetch(`productos/sugerir-sat?producto=${encodeURIComponent(nombre)}`);
                if (!response.ok) {
         ");
                WriteLiteral(@"           let errMsg = 'Error de conexión con la IA';
                    try {
                        const errData = await response.json();
                        if(errData.message) errMsg = errData.message;
                    } catch(e) {}
                    throw new Error(errMsg);
                }
                
                const sugerencias = await response.json();
                
                if (!Array.isArray(sugerencias) || sugerencias.length === 0) {
                    throw new Error('Formato de respuesta inválido de la IA');
                }

                let htmlContent = '<div class=""list-group text-start mt-3"">';
                sugerencias.forEach(sug => {
                    htmlContent += `
                        <button type=""button"" class=""list-group-item list-group-item-action py-3"" onclick=""seleccionarClaveSat(${jsArg(sug.clave)})"">
                            <div class=""d-flex w-100 justify-content-between"">
                                <h6 clas");
                WriteLiteral(@"s=""mb-1 text-primary fw-bold"">${escHtml(sug.clave)}</h6>
                            </div>
                            <p class=""mb-1 small"">${escHtml(sug.descripcion)}</p>
                        </button>
                    `;
                });
                htmlContent += '</div>';

                Swal.fire({
                    title: '<i class=""bi bi-robot text-primary""></i> Analizador Inteligente SAT',
                    html: `<p class=""mb-0"">Estas son las mejores sugerencias basadas en: <strong>""${escHtml(nombre)}""</strong></p>` + htmlContent,
                    showConfirmButton: false,
                    showCloseButton: true
                });

            } catch (err) {
                Swal.fire('Error', 'No se pudieron generar sugerencias. ' + escHtml(err.message), 'error');
            } finally {
                btn.innerHTML = originalIcon;
                btn.disabled = false;
            }
        }

        function seleccionarClaveSat(clave) {
            document.getElementById(""prodClave");
                WriteLiteral(@"Sat"").value = clave;
            Swal.close();
            
            // Animación visual para indicar que se llenó
            const input = document.getElementById(""prodClaveSat"");
            input.classList.add(""bg-success"", ""text-white"");
            setTimeout(() => {
                input.classList.remove(""bg-success"", ""text-white"");
            }, 800);
        }

        async function guardarProducto() {
            const data = {
                codigo: document.getElementById(""prodCodigo"").value,
                nombre: document.getElementById(""prodNombre"").value,
                precio: parseFloat(document.getElementById(""prodPrecio"").value),
                familiaId: parseInt(document.getElementById(""prodFamilia"").value),
                claveSat: document.getElementById(""prodClaveSat"").value,
                claveUnidad: document.getElementById(""prodClaveUnidad"").value,
                disponible: document.getElementById(""prodDisponible"").checked ? 1 : 0,
                ");
                WriteLiteral("ventaNegativo: document.getElementById(\"prodVentaNegativo\").checked ? 1 : 0\r\n            };\r\n\r\n            if (!data.codigo || !data.nombre) {\r\n                Swal.fire(\'Error\', \'Código y Nombre son obligatorios.\', \'error\');\r\n                return;\r\n            }\r\n\r\n            const btn = event.target.closest(\'button\');\r\n            const originalHtml = btn.innerHTML;\r\n            btn.innerHTML = \'<span class=\"spinner-border spinner-border-sm me-2\"></span> Guardando...\';\r\n            btn.disabled = true;\r\n\r\n            try {\r\n                const response = await fetch(\"productos/guardar\", {\r\n                    method: \"POST\",\r\n                    headers: { \"Content-Type\": \"application/json\" },\r\n                    body: JSON.stringify(data)\r\n                });\r\n                const res = await response.json();\r\n                if (res.success) {\r\n                    Swal.fire(\'Éxito\', \'Producto guardado correctamente.\', \'success\');\r\n                    bootstrap.Modal.getInstance(document.getElementB");
                WriteLiteral(@"yId('modalProducto')).hide();
                    cargarProductos();
                } else {
                    Swal.fire('Error', escHtml(res.mensaje || 'Error desconocido'), 'error');
                }
            } catch (err) {
                Swal.fire('Error', 'Error crítico en el servidor.', 'error');
            } finally {
                btn.innerHTML = originalHtml;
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
