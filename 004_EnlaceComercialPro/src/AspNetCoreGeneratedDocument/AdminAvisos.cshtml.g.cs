#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_AdminAvisos), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/AdminAvisos.cshtml")]

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_AdminAvisos), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/AdminAvisos.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line default
    using System;
    using System.Collections.Generic;
    using System.Threading.Tasks;
    using System.Runtime.CompilerServices;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    #nullable restore
    #line 1 "C:\ASP-NET-CORE\FULLSTACK3\WebApp-Core\Views\EnlaceComercialPro\AdminAvisos.cshtml"
    using EnlaceComercialPro.Models;

#line default
#line hidden
    #nullable disable
    #nullable restore
    #line 2 "C:\ASP-NET-CORE\FULLSTACK3\WebApp-Core\Views\EnlaceComercialPro\AdminAvisos.cshtml"
    using System.Text.Json;

#line default
#line hidden
    #nullable disable
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/AdminAvisos.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_EnlaceComercialPro_AdminAvisos : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<System.Collections.Generic.IEnumerable<Aviso>>
    {
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line 4 "C:\ASP-NET-CORE\FULLSTACK3\WebApp-Core\Views\EnlaceComercialPro\AdminAvisos.cshtml"
  
    Layout = "~/Views/Shared/_Layout.cshtml";
    ViewData["Title"] = "Gestión de Avisos";
    ViewData["MenuActivo"] = "Configuracion";

#line default
#line hidden
#nullable disable
            WriteLiteral(@"
<div class=""container-fluid"">
    <div class=""d-flex justify-content-between align-items-center mb-4"">
        <h4 class=""fw-bold m-0 text-dark""><i class=""bi bi-megaphone me-2 text-primary""></i> Tablón de Avisos</h4>
        <button class=""btn btn-primary shadow-sm"" onclick=""abrirModalNuevo()""><i class=""bi bi-plus-lg""></i> Nuevo Aviso</button>
    </div>

    <div class=""card border-0 shadow-sm"" style=""border-radius: 12px;"">
        <div class=""table-responsive"">
            <table class=""table table-hover align-middle mb-0"">
                <thead class=""bg-light"">
                    <tr>
                        <th class=""ps-3"">Estado</th>
                        <th>Título</th>
                        <th>Prioridad</th>
                        <th>Publicado</th>
                        <th class=""text-end pe-3"">Acciones</th>
                    </tr>
                </thead>
                <tbody>
");
#nullable restore
#line 30 "C:\ASP-NET-CORE\FULLSTACK3\WebApp-Core\Views\EnlaceComercialPro\AdminAvisos.cshtml"
                     foreach (var aviso in Model)
                    {

#line default
#line hidden
#nullable disable
            WriteLiteral("                        <tr>\r\n                            <td class=\"ps-3\">\r\n");
#nullable restore
#line 33 "C:\ASP-NET-CORE\FULLSTACK3\WebApp-Core\Views\EnlaceComercialPro\AdminAvisos.cshtml"
                                 if (aviso.Activo) {

#line default
#line hidden
#nullable disable
            WriteLiteral("                                    <span class=\"badge bg-success\">Activo</span>\r\n");
#nullable restore
#line 35 "C:\ASP-NET-CORE\FULLSTACK3\WebApp-Core\Views\EnlaceComercialPro\AdminAvisos.cshtml"
                                } else {

#line default
#line hidden
#nullable disable
            WriteLiteral("                                    <span class=\"badge bg-secondary\">Inactivo</span>\r\n");
#nullable restore
#line 37 "C:\ASP-NET-CORE\FULLSTACK3\WebApp-Core\Views\EnlaceComercialPro\AdminAvisos.cshtml"
                                }

#line default
#line hidden
#nullable disable
            WriteLiteral("                            </td>\r\n                            <td class=\"fw-bold\">");
#nullable restore
#line 39 "C:\ASP-NET-CORE\FULLSTACK3\WebApp-Core\Views\EnlaceComercialPro\AdminAvisos.cshtml"
                                           Write(aviso.Titulo);

#line default
#line hidden
#nullable disable
            WriteLiteral("</td>\r\n                            <td>\r\n");
#nullable restore
#line 41 "C:\ASP-NET-CORE\FULLSTACK3\WebApp-Core\Views\EnlaceComercialPro\AdminAvisos.cshtml"
                                 switch (aviso.Prioridad) {
                                    case 1: 

#line default
#line hidden
#nullable disable
            WriteLiteral(" <span class=\"text-warning fw-bold\"><i class=\"bi bi-exclamation-triangle-fill\"></i> Importante</span>");
#nullable restore
#line 42 "C:\ASP-NET-CORE\FULLSTACK3\WebApp-Core\Views\EnlaceComercialPro\AdminAvisos.cshtml"
                                         break;
                                    case 2: 

#line default
#line hidden
#nullable disable
            WriteLiteral(" <span class=\"text-danger fw-bold\"><i class=\"bi bi-exclamation-octagon-fill\"></i> Urgente</span>");
#nullable restore
#line 43 "C:\ASP-NET-CORE\FULLSTACK3\WebApp-Core\Views\EnlaceComercialPro\AdminAvisos.cshtml"
                                       break;
                                    default: 

#line default
#line hidden
#nullable disable
            WriteLiteral(" <span class=\"text-muted small\">Normal</span>");
#nullable restore
#line 44 "C:\ASP-NET-CORE\FULLSTACK3\WebApp-Core\Views\EnlaceComercialPro\AdminAvisos.cshtml"
                                      break;
                                }

#line default
#line hidden
#nullable disable
            WriteLiteral("                            </td>\r\n                            <td class=\"text-muted\">");
#nullable restore
#line 46 "C:\ASP-NET-CORE\FULLSTACK3\WebApp-Core\Views\EnlaceComercialPro\AdminAvisos.cshtml"
                                              Write(aviso.FechaPublicacion.ToString("dd/MM/yyyy"));

#line default
#line hidden
#nullable disable
            WriteLiteral("</td>\r\n                            <td class=\"text-end pe-3\">\r\n                                <button class=\"btn btn-outline-info btn-sm me-1\"");
            BeginWriteAttribute("onclick", " onclick='", 2609, "'", 2687, 3);
            WriteAttributeValue("", 2619, "editarAviso(", 2619, 12, true);
#nullable restore
#line 48 "C:\ASP-NET-CORE\FULLSTACK3\WebApp-Core\Views\EnlaceComercialPro\AdminAvisos.cshtml"
WriteAttributeValue("", 2631, Html.Raw(JsonSerializer.Serialize(aviso)), 2631, 55, false);

#line default
#line hidden
#nullable disable
            WriteAttributeValue("", 2686, ")", 2686, 1, true);
            EndWriteAttribute();
            WriteLiteral("><i class=\"bi bi-pencil\"></i></button>\r\n                                <button class=\"btn btn-outline-danger btn-sm\"");
            BeginWriteAttribute("onclick", " onclick=\"", 2805, "\"", 2835, 3);
            WriteAttributeValue("", 2815, "eliminarAviso(", 2815, 14, true);
#nullable restore
#line 49 "C:\ASP-NET-CORE\FULLSTACK3\WebApp-Core\Views\EnlaceComercialPro\AdminAvisos.cshtml"
WriteAttributeValue("", 2829, aviso.Id, 2829, 5, false);

#line default
#line hidden
#nullable disable
            WriteAttributeValue("", 2834, ")", 2834, 1, true);
            EndWriteAttribute();
            WriteLiteral("><i class=\"bi bi-trash\"></i></button>\r\n                            </td>\r\n                        </tr>\r\n");
#nullable restore
#line 52 "C:\ASP-NET-CORE\FULLSTACK3\WebApp-Core\Views\EnlaceComercialPro\AdminAvisos.cshtml"
                    }

#line default
#line hidden
#nullable disable
            WriteLiteral(@"                </tbody>
            </table>
        </div>
    </div>
</div>

<!-- Modal Aviso -->
<div class=""modal fade"" id=""modalAviso"" tabindex=""-1"">
    <div class=""modal-dialog modal-lg"">
        <div class=""modal-content border-0 shadow"">
            <div class=""modal-header bg-primary text-white"">
                <h5 class=""modal-title"" id=""modalTitle"">Nuevo Aviso</h5>
                <button type=""button"" class=""btn-close btn-close-white"" data-bs-dismiss=""modal""></button>
            </div>
            <div class=""modal-body"">
                <input type=""hidden"" id=""txtId"" value=""0"">
                <div class=""mb-3"">
                    <label class=""form-label fw-bold"">Título del Aviso</label>
                    <input type=""text"" id=""txtTitulo"" class=""form-control"" placeholder=""Ej: Mantenimiento de servidores, Cambio de horario..."">
                </div>
                <div class=""mb-3"">
                    <label class=""form-label fw-bold"">Contenid");
            WriteLiteral(@"o</label>
                    <textarea id=""txtContenido"" class=""form-control"" rows=""5"" placeholder=""Escribe el mensaje completo aquí...""></textarea>
                </div>
                <div class=""row"">
                    <div class=""col-md-6"">
                        <label class=""form-label fw-bold"">Prioridad</label>
                        <select id=""selPrioridad"" class=""form-select"">
                            <option value=""0"">Normal</option>
                            <option value=""1"">Importante</option>
                            <option value=""2"">Urgente</option>
                        </select>
                    </div>
                    <div class=""col-md-6 d-flex align-items-end"">
                        <div class=""form-check form-switch mb-2 ms-3"">
                            <input class=""form-check-input"" type=""checkbox"" id=""chkActivo"" checked>
                            <label class=""form-check-label fw-bold"" for=""chkActivo"">Aviso Activo</label>
                        </div>
       ");
            WriteLiteral(@"             </div>
                </div>
            </div>
            <div class=""modal-footer border-0"">
                <button type=""button"" class=""btn btn-light"" data-bs-dismiss=""modal"">Cerrar</button>
                <button type=""button"" class=""btn btn-primary px-4"" onclick=""guardarAviso()"">Guardar Aviso</button>
            </div>
        </div>
    </div>
</div>

");
            DefineSection("Scripts", async() => {
                WriteLiteral(@"
    <script>
        const modal = new bootstrap.Modal(document.getElementById('modalAviso'));

        function abrirModalNuevo() {
            document.getElementById('txtId').value = ""0"";
            document.getElementById('txtTitulo').value = """";
            document.getElementById('txtContenido').value = """";
            document.getElementById('selPrioridad').value = ""0"";
            document.getElementById('chkActivo').checked = true;
            document.getElementById('modalTitle').innerText = ""Nuevo Aviso"";
            modal.show();
        }

        function editarAviso(a) {
            document.getElementById('txtId').value = a.Id;
            document.getElementById('txtTitulo').value = a.Titulo;
            document.getElementById('txtContenido').value = a.Contenido;
            document.getElementById('selPrioridad').value = a.Prioridad;
            document.getElementById('chkActivo').checked = a.Activo;
            document.getElementById('modalTitle').innerText = ""Edita");
                WriteLiteral(@"r Aviso"";
            modal.show();
        }

        async function guardarAviso() {
            const data = {
                Id: parseInt(document.getElementById('txtId').value),
                Titulo: document.getElementById('txtTitulo').value,
                Contenido: document.getElementById('txtContenido').value,
                Prioridad: parseInt(document.getElementById('selPrioridad').value),
                Activo: document.getElementById('chkActivo').checked
            };

            if(!data.Titulo || !data.Contenido) {
                Swal.fire(""Error"", ""Debes completar el título y el contenido."", ""error"");
                return;
            }

            try {
                const res = await fetch('/api/EnlaceComercialPro/avisos-guardar', {
                    method: 'POST',
                    headers: { 'Content-Type': 'application/json' },
                    body: JSON.stringify(data)
                });

                if(res.ok) {
                    ");
                WriteLiteral(@"Swal.fire(""Éxito"", ""Aviso guardado correctamente."", ""success"").then(() => location.reload());
                } else {
                    Swal.fire(""Error"", ""No se pudo guardar el aviso."", ""error"");
                }
            } catch (e) {
                Swal.fire(""Error"", ""Fallo de conexión."", ""error"");
            }
        }

        async function eliminarAviso(id) {
            const confirm = await Swal.fire({
                title: '¿Eliminar aviso?',
                text: ""Esta acción no se puede deshacer."",
                icon: 'warning',
                showCancelButton: true,
                confirmButtonText: 'Sí, eliminar',
                cancelButtonText: 'Cancelar'
            });

            if(confirm.isConfirmed) {
                try {
                    const res = await fetch(`/api/EnlaceComercialPro/avisos-eliminar/${id}`, { method: 'DELETE' });
                    if(res.ok) {
                        Swal.fire(""Eliminado"", ""El aviso ha sido borrado."", ""su");
                WriteLiteral(@"ccess"").then(() => location.reload());
                    }
                } catch (e) { Swal.fire(""Error"", ""Fallo de conexión."", ""error""); }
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
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<System.Collections.Generic.IEnumerable<Aviso>> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
