#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_Crm_Contactos_Index), @"mvc.1.0.view", @"/Views/Crm/Contactos/Index.cshtml")]

namespace AspNetCoreGeneratedDocument
{
    using Microsoft.AspNetCore.Authentication;
    using Microsoft.AspNetCore.Authentication.Cookies;
    using Microsoft.AspNetCore.Authorization;
    using Microsoft.AspNetCore.DataProtection;
    using Microsoft.AspNetCore.Http;
    using Microsoft.AspNetCore.Http.HttpResults;
    using Microsoft.AspNetCore.HttpOverrides;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.RateLimiting;
    using Microsoft.Data.SqlClient;
    using Scriban;
    using Scriban.Runtime;
    using System;
    using System.Collections.Concurrent;
    using System.ComponentModel;
    using System.IO.Compression;
    using System.Linq.Expressions;
    using System.Net.Http;
    using System.Net.Http.Json;
    using System.Net.Mail;
    using System.Net.NetworkInformation;
    using System.Net.Sockets;
    using System.Runtime.Loader;
    using System.Security.Claims;
    using System.Security.Cryptography;
    using System.ServiceProcess;
    using System.Text.Json;
    using System.Threading.Tasks;
    using MailKit.Net.Smtp;
    using MailKit.Security;
    using Dapper;
    using MimeKit;

    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Crm/Contactos/Index.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_Crm_Contactos_Index : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            Layout = "~/Views/Shared/_Layout.cshtml";
            WriteLiteral(@"
<div class=""container-fluid py-4"">
    <div class=""d-flex justify-content-between align-items-center mb-3"">
        <div>
            <h3 class=""mb-1""><i class=""bi bi-person-vcard text-primary me-2""></i>Contactos</h3>
            <p class=""text-muted mb-0 small"">Personas vinculadas a empresas o prospectos. El ""Contacto principal"" es quien recibe comunicación predeterminada.</p>
        </div>
        <button id=""btnNuevo"" class=""btn btn-primary""><i class=""bi bi-plus-lg me-1""></i>Nuevo contacto</button>
    </div>

    <div class=""card border-0 shadow-sm mb-3"">
        <div class=""card-body py-2"">
            <div class=""row g-2 align-items-end"">
                <div class=""col-md-6"">
                    <label class=""form-label small mb-1"">Buscar</label>
                    <input id=""fTexto"" type=""text"" class=""form-control form-control-sm"" placeholder=""Nombre, puesto, correo, teléfono, empresa..."">
                </div>
                <div class=""col-md-3"">
                    <label class=""form-label sma");
            WriteLiteral("ll mb-1\">Filtrar por empresa</label>\n                    <select id=\"fEmpresa\" class=\"form-select form-select-sm\">\n                        <option value=\"\">Todas</option>\n                    </select>\n                </div>\n                <div class=\"col-md-2\">\n                    <button id=\"btnRefrescar\" class=\"btn btn-sm btn-outline-secondary w-100\">\n                        <i class=\"bi bi-arrow-clockwise\"></i> Refrescar\n                    </button>\n                </div>\n            </div>\n        </div>\n    </div>\n\n    <div class=\"card border-0 shadow-sm\">\n        <div class=\"table-responsive\">\n            <table class=\"table table-hover mb-0 align-middle\">\n                <thead class=\"table-light\">\n                    <tr>\n                        <th class=\"ps-3\" style=\"width:40px\"></th>\n                        <th>Nombre</th>\n                        <th>Puesto</th>\n                        <th>Empresa / Prospecto</th>\n                        <th>Correo</th>\n                        <th>Teléfono</th>\n                        <th class=\"pe-3 text-end\">Acciones</th>\n                    </tr>\n                </thead>\n                <tbody id=\"tbody\">\n       " +
@"             <tr><td colspan=""7"" class=""text-center py-3 text-muted"">Cargando...</td></tr>
                </tbody>
            </table>
        </div>
    </div>
</div>

<!-- Modal Contacto -->
<div class=""modal fade"" id=""modalContacto"" tabindex=""-1"">
    <div class=""modal-dialog modal-lg"">
        <div class=""modal-content"">
            <div class=""modal-header"">
                <h5 class=""modal-title"">Contacto</h5>
                <button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button>
            </div>
            <div class=""modal-body"">
                <input type=""hidden"" id=""cId"">
                <div class=""row g-2"">
                    <div class=""col-md-8"">
                        <label class=""form-label small"">Nombre completo *</label>
                        <input id=""cNombre"" type=""text"" class=""form-control form-control-sm"">
                    </div>
                    <div class=""col-md-4"">
                        <label class=""form-label small"">Puesto</label>
          ");
            WriteLiteral(@"              <input id=""cPuesto"" type=""text"" class=""form-control form-control-sm"" placeholder=""Director de TI, Compras..."">
                    </div>
                    <div class=""col-md-6"">
                        <label class=""form-label small"">Correo</label>
                        <input id=""cCorreo"" type=""email"" class=""form-control form-control-sm"">
                    </div>
                    <div class=""col-md-6"">
                        <label class=""form-label small"">Teléfono</label>
                        <input id=""cTelefono"" type=""text"" class=""form-control form-control-sm"">
                    </div>
                    <div class=""col-md-6"">
                        <label class=""form-label small"">Vincular a Empresa</label>
                        <select id=""cEmpresa"" class=""form-select form-select-sm"">
                            <option value="""">— ninguna —</option>
                        </select>
                    </div>
                    <div class=""col-md-6"">
                        <label class=""form-label small"">O vincular a Prospecto (ID)</label>
                        <input id=""cProspecto"" type=""number"" min=""1"" clas");
            WriteLiteral("s=\"form-control form-control-sm\" placeholder=\"ej. 12\">\n                    </div>\n                    <div class=\"col-md-12\">\n                        <label class=\"form-label small\">Notas</label>\n                        <textarea id=\"cNotas\" rows=\"2\" class=\"form-control form-control-sm\" placeholder=\"Preferencias, mejores horarios, idioma...\"></textarea>\n                    </div>\n                    <div class=\"col-md-12\">\n                        <div class=\"form-check\">\n                            <input id=\"cPrincipal\" type=\"checkbox\" class=\"form-check-input\">\n                            <label class=\"form-check-label small\" for=\"cPrincipal\">\n                                <i class=\"bi bi-star-fill text-warning me-1\"></i>Es el contacto principal de la empresa (recibe comunicación por defecto)\n");
            WriteLiteral(@"                            </label>
                        </div>
                    </div>
                </div>
                <div class=""alert alert-danger d-none mt-2"" id=""cError""></div>
                <div class=""alert alert-info small mt-2 mb-0"">
                    Debe vincularse a una empresa o a un prospecto (mínimo uno).
                </div>
            </div>
            <div class=""modal-footer"">
                <button class=""btn btn-secondary btn-sm"" data-bs-dismiss=""modal"">Cancelar</button>
                <button id=""btnGuardar"" class=""btn btn-primary btn-sm"">Guardar</button>
            </div>
        </div>
    </div>
</div>

");
            Write(Html.AntiForgeryToken());
            WriteLiteral(@"
<script>
document.addEventListener('DOMContentLoaded', function () {
    var token = document.querySelector('input[name=""__RequestVerificationToken""]').value;
    var modal = new bootstrap.Modal(document.getElementById('modalContacto'));
    function esc(s) { return (s == null ? '' : String(s)).replace(/[&<>\""']/g, c => ({'&':'&amp;','<':'&lt;','>':'&gt;','""':'&quot;',""'"":'&#39;'})[c]); }

    async function cargarEmpresas() {
        try {
            var r = await fetch('/Crm/Empresas/api/listar?estatus=ACTIVA');
            var d = await r.json();
            if (!d.ok) return;
            var optsHtml = '<option value="""">— ninguna —</option>' +
                d.rows.map(e => '<option value=""' + e.idEmpresa + '"">' + esc(e.razonSocial) + '</option>').join('');
            document.getElementById('cEmpresa').innerHTML = optsHtml;
            // También filtro
            document.getElementById('fEmpresa').innerHTML = '<option value="""">Todas</option>' +
                d.rows.map(e => '<option value=""' + e");
            WriteLiteral(".idEmpresa + \'\">\' + esc(e.razonSocial) + \'</option>\').join(\'\');\n        } catch {}\n    }\n\n    async function cargar() {\n        var texto = document.getElementById(\'fTexto\').value;\n        var idEmpresa = document.getElementById(\'fEmpresa\').value;\n        var tbody = document.getElementById(\'tbody\');\n        tbody.innerHTML = \'<tr><td colspan=\"7\" class=\"text-center py-3 text-muted\">Cargando...</td></tr>\';\n        try {\n            var qs = \'texto=\' + encodeURIComponent(texto);\n            if (idEmpresa) qs += \'&idEmpresa=\' + idEmpresa;\n            var r = await fetch(\'/Crm/Contactos/api/listar?\' + qs);\n            var d = await r.json();\n            if (!d.ok) throw new Error();\n            if (!d.rows.length) { tbody.innerHTML = \'<tr><td colspan=\"7\" class=\"text-center py-3 text-muted\">Sin contactos.</td></tr>\'; return; }\n            tbody.innerHTML = d.rows.map(c => {\n                var vinculo = c.empresaRazon ? \'<span class=\"badge bg-light text-dark border\"><i class=\"bi bi-building me-1\"></i>\' + esc(c.emp");
            WriteLiteral(@"resaRazon) + '</span>'
                            : c.prospectoNombre ? '<span class=""badge bg-light text-dark border""><i class=""bi bi-person me-1""></i>' + esc(c.prospectoNombre) + '</span>'
                            : '<span class=""text-muted small"">—</span>';
                return `
                <tr>
                    <td class=""ps-3 text-center"">
                        ${c.esPrincipal
                            ? '<i class=""bi bi-star-fill text-warning"" title=""Contacto principal""></i>'
                            : '<button class=""btn btn-sm btn-link p-0 btn-star"" data-id=""' + c.idContacto + '"" title=""Marcar como principal""><i class=""bi bi-star text-muted""></i></button>'}
                    </td>
                    <td><strong>${esc(c.nombre)}</strong></td>
                    <td class=""small"">${esc(c.puesto || '—')}</td>
                    <td>${vinculo}</td>
                    <td class=""small"">${c.correo ? '<a href=""mailto:' + esc(c.correo) + '"">' + esc(c.correo) + '</a>' : '—'}</td>
   ");
            WriteLiteral(@"                 <td class=""small"">${esc(c.telefono || '—')}</td>
                    <td class=""pe-3 text-end"">
                        <button class=""btn btn-sm btn-outline-secondary btn-edit"" data-id=""${c.idContacto}""><i class=""bi bi-pencil""></i></button>
                        <button class=""btn btn-sm btn-outline-danger btn-del"" data-id=""${c.idContacto}""><i class=""bi bi-trash""></i></button>
                    </td>
                </tr>`;
            }).join('');
            tbody.querySelectorAll('.btn-edit').forEach(b => b.addEventListener('click', () => editar(b.dataset.id)));
            tbody.querySelectorAll('.btn-del').forEach(b => b.addEventListener('click', () => eliminar(b.dataset.id)));
            tbody.querySelectorAll('.btn-star').forEach(b => b.addEventListener('click', () => marcarPrincipal(b.dataset.id)));
        } catch {
            tbody.innerHTML = '<tr><td colspan=""7"" class=""text-center py-3 text-danger"">Error al cargar.</td></tr>';
        }
    }

    function limpiar() {
     ");
            WriteLiteral(@"   document.getElementById('cId').value = '';
        ['cNombre','cPuesto','cCorreo','cTelefono','cProspecto','cNotas'].forEach(id => document.getElementById(id).value = '');
        document.getElementById('cEmpresa').value = '';
        document.getElementById('cPrincipal').checked = false;
        document.getElementById('cError').classList.add('d-none');
    }

    async function editar(id) {
        limpiar();
        try {
            var r = await fetch('/Crm/Contactos/api/' + id);
            var d = await r.json();
            if (!d.ok) throw new Error();
            var c = d.contacto;
            document.getElementById('cId').value = c.idContacto;
            document.getElementById('cNombre').value = c.nombre || '';
            document.getElementById('cPuesto').value = c.puesto || '';
            document.getElementById('cCorreo').value = c.correo || '';
            document.getElementById('cTelefono').value = c.telefono || '';
            document.getElementById('cEmpresa').value = c.idEmpresa");
            WriteLiteral(" || '';\n            document.getElementById('cProspecto').value = c.idProspecto || '';\n            document.getElementById('cNotas').value = c.notas || '';\n            document.getElementById('cPrincipal').checked = c.esPrincipal;\n            modal.show();\n        } catch { alert('No se pudo cargar el contacto'); }\n    }\n\n    async function eliminar(id) {\n        if (!confirm('¿Eliminar contacto #' + id + '?')) return;\n        await fetch('/Crm/Contactos/api/' + id + '/eliminar', { method: 'POST', headers: { 'RequestVerificationToken': token } });\n        cargar();\n    }\n\n    async function marcarPrincipal(id) {\n        await fetch('/Crm/Contactos/api/' + id + '/principal', { method: 'POST', headers: { 'RequestVerificationToken': token } });\n        cargar();\n    }\n\n    document.getElementById('btnNuevo').addEventListener('click', () => { limpiar(); modal.show(); });\n    document.getElementById('btnRefrescar').addEventListener('click', cargar);\n    document.getElementById('fEmpresa').addEventListener('change'");
            WriteLiteral(@", cargar);
    document.getElementById('fTexto').addEventListener('input', cargar);

    document.getElementById('btnGuardar').addEventListener('click', async function () {
        var err = document.getElementById('cError'); err.classList.add('d-none');
        var nombre = document.getElementById('cNombre').value.trim();
        if (!nombre) { err.textContent = 'Nombre requerido'; err.classList.remove('d-none'); return; }
        var idEmp = document.getElementById('cEmpresa').value;
        var idProsp = document.getElementById('cProspecto').value;
        if (!idEmp && !idProsp) { err.textContent = 'Vincula a una empresa o prospecto'; err.classList.remove('d-none'); return; }
        this.disabled = true;
        try {
            var idTxt = document.getElementById('cId').value;
            var body = {
                idContacto: idTxt ? parseInt(idTxt, 10) : null,
                idEmpresa: idEmp ? parseInt(idEmp, 10) : null,
                idProspecto: idProsp ? parseInt(idProsp, 10) : null,
        ");
            WriteLiteral(@"        nombre: nombre,
                puesto: document.getElementById('cPuesto').value.trim() || null,
                correo: document.getElementById('cCorreo').value.trim() || null,
                telefono: document.getElementById('cTelefono').value.trim() || null,
                notas: document.getElementById('cNotas').value.trim() || null,
                esPrincipal: document.getElementById('cPrincipal').checked
            };
            var r = await fetch('/Crm/Contactos/api/guardar', {
                method: 'POST',
                headers: { 'Content-Type': 'application/json', 'RequestVerificationToken': token },
                body: JSON.stringify(body)
            });
            var d = await r.json();
            if (!d.ok) throw new Error(d.error || 'Error');
            modal.hide();
            cargar();
        } catch (e) {
            err.textContent = e.message;
            err.classList.remove('d-none');
        } finally { this.disabled = false; }
    });

    (async function () {");
            WriteLiteral(@"
        await cargarEmpresas();
        await cargar();
    })();
});
</script>
");
        }
        #pragma warning restore 1998
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
        #nullable disable
    }
}
#pragma warning restore 1591
