#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_Crm_Empresas_Index), @"mvc.1.0.view", @"/Views/Crm/Empresas/Index.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    #line 1 "C:\proyectos_enlace\EnlaceComercialPro\Views\_ViewImports.cshtml"

    #line default
    #line hidden
    #line 2 "C:\proyectos_enlace\EnlaceComercialPro\Views\_ViewImports.cshtml"

    #line default
    #line hidden
    #line 3 "C:\proyectos_enlace\EnlaceComercialPro\Views\_ViewImports.cshtml"
    using EnlaceSuite.Shared.Services;

    #line default
    #line hidden
    #line 4 "C:\proyectos_enlace\EnlaceComercialPro\Views\_ViewImports.cshtml"
    using EnlaceSuite.Shared.Models;

    #line default
    #line hidden
    #line 5 "C:\proyectos_enlace\EnlaceComercialPro\Views\_ViewImports.cshtml"

    #line default
    #line hidden
    #line 6 "C:\proyectos_enlace\EnlaceComercialPro\Views\_ViewImports.cshtml"

    #line default
    #line hidden
    #line 7 "C:\proyectos_enlace\EnlaceComercialPro\Views\_ViewImports.cshtml"
    using Microsoft.AspNetCore.Authorization;

    #line default
    #line hidden
    #line 8 "C:\proyectos_enlace\EnlaceComercialPro\Views\_ViewImports.cshtml"
    using Microsoft.AspNetCore.Mvc;

    #line default
    #line hidden
    #line 10 "C:\proyectos_enlace\EnlaceComercialPro\Views\_ViewImports.cshtml"
    using System.Text.Json;

    #line default
    #line hidden
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Crm/Empresas/Index.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_Crm_Empresas_Index : Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #pragma warning disable 1998
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line 1 "C:\proyectos_enlace\EnlaceComercialPro\Views\Crm\Empresas\Index.cshtml"
  
    Layout = "~/Views/Shared/_Layout.cshtml";
    string qsT = Context.Request.Query.ContainsKey("istab") ? "?istab=1" : "";

#line default
#line hidden
#nullable disable
            WriteLiteral(@"
<style>
    .emp-avatar { width:36px; height:36px; border-radius:50%; display:inline-flex; align-items:center; justify-content:center;
                  font-weight:700; font-size:.8rem; color:#fff; letter-spacing:.04em; flex-shrink:0 }
    .emp-row { vertical-align: middle }
    .emp-row:hover { background:#f8fafc }
    .rfc-chip { display:inline-block; background:#f1f5f9; color:#475569; padding:3px 8px; border-radius:6px;
                font-family:'Cascadia Code',Consolas,monospace; font-size:.75rem; letter-spacing:.02em }
    .col-icon { color:#94a3b8; margin-right:6px; font-size:.85rem }
    .web-link { color:#2563eb; text-decoration:none; font-size:.85rem }
    .web-link:hover { text-decoration:underline }
    .acciones-cell .btn-360, .acciones-cell .btn-icon { margin-left:3px }
    .btn-360 { background:#2563eb; color:#fff; border:0; padding:.28rem .55rem; border-radius:6px; font-size:.72rem; font-weight:700; letter-spacing:.04em }
    .btn-360:hover { background:#1d4ed8; color:#fff }
    .btn-icon { background:#fff; border:1px solid #e2e8f0; color:#475569; padding:.28rem .45rem; border-radius:6px; font-size:.78rem }
    .btn-icon:hover { background:#f8fafc; color:#2563eb; border-color:#94a3b8 }
    .btn-icon.danger:hover { color:#dc2626; border-color:#fca5a5; background:#fef2f2 }
    .btn-icon.productos { color:#1e40af }
    .btn-icon.contactos { color:#0ea5e9 }
    .table-empresas thead { background:#f8fafc; border-top:3px solid #2563eb }
    .sync-pulse { animation: pulse 1.2s infinite; }
    @keyframes pulse { 0%,100%{opacity:1} 50%{opacity:.55} }
</style>

<div class=""container-fluid py-3"">
    <div class=""d-flex justify-content-between align-items-end mb-3"">
        <div>
            <h3 class=""mb-1""><i class=""bi bi-buildings text-primary me-2""></i>Directorio de Empresas</h3>
            <p class=""text-muted mb-0 small"">Cuentas B2B · Vista 360 con contactos, cotizaciones, licencias y tickets.</p>
        </div>
        <div class=""d-flex gap-2 align-items-end flex-wrap"">
            <div style=""width:240px"">
                <input id=""fTexto"" type=""text"" class=""form-control form-control-sm"" placeholder=""Buscar razón, RFC, email..."">
            </div>
            <select id=""fSector"" class=""form-select form-select-sm"" style=""width:160px"">
                <option value="""">Todos los sectores</option>
            </select>
            <select id=""fEstatus"" class=""form-select form-select-sm"" style=""width:130px"">
                <option value="""">Todos</option>
                <option value=""ACTIVA"">Activa</option>
                <option value=""INACTIVA"">Inactiva</option>
                <option value=""PROSPECTO"">Prospecto</option>
            </select>
            <button id=""btnSincronizar"" class=""btn btn-sm btn-outline-primary"" title=""Importar empresas desde la BD LORLEREL activa"">
                <i class=""bi bi-cloud-download me-1""></i>Sincronizar IdNube
            </button>
            <button id=""btnNueva"" class=""btn btn-primary btn-sm""><i class=""bi bi-plus-lg me-1""></i>Nueva empresa</button>
        </div>
    </div>

    <div class=""alert alert-info d-none small mb-3"" id=""syncResult"" role=""alert""></div>

    <div class=""card border-0 shadow-sm"">
        <div class=""table-responsive"">
            <table class=""table table-empresas mb-0"">
                <thead>
                    <tr style=""font-size:.72rem;color:#64748b;text-transform:uppercase;letter-spacing:.04em"">
                        <th class=""ps-3 py-2"">Razón social</th>
                        <th class=""py-2"">RFC</th>
                        <th class=""py-2"">Ciudad</th>
                        <th class=""py-2"">Sitio web</th>
                        <th class=""py-2"">Teléfono</th>
                        <th class=""py-2"">Registro</th>
                        <th class=""pe-3 py-2 text-end"">Acciones</th>
                    </tr>
                </thead>
                <tbody id=""tbody""><tr><td colspan=""7"" class=""text-center py-4 text-muted"">Cargando...</td></tr></tbody>
            </table>
        </div>
    </div>
</div>

<div class=""modal fade"" id=""modalEmpresa"" tabindex=""-1"">
    <div class=""modal-dialog modal-lg"">
        <div class=""modal-content"">
            <div class=""modal-header""><h5 class=""modal-title"">Empresa</h5><button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button></div>
            <div class=""modal-body"">
                <input type=""hidden"" id=""eId"">
                <div class=""row g-2"">
                    <div class=""col-md-8""><label class=""form-label small"">Razón social *</label><input id=""eRazon"" type=""text"" class=""form-control form-control-sm"" required></div>
                    <div class=""col-md-4""><label class=""form-label small"">RFC</label><input id=""eRFC"" type=""text"" class=""form-control form-control-sm"" style=""text-transform:uppercase""></div>
                    <div class=""col-md-8""><label class=""form-label small"">Nombre comercial</label><input id=""eComercial"" type=""text"" class=""form-control form-control-sm""></div>
                    <div class=""col-md-4""><label class=""form-label small"">Sector</label><input id=""eSector"" type=""text"" class=""form-control form-control-sm"" placeholder=""Manufactura, Retail...""></div>
                    <div class=""col-md-6""><label class=""form-label small"">Email</label><input id=""eEmail"" type=""email"" class=""form-control form-control-sm""></div>
                    <div class=""col-md-6""><label class=""form-label small"">Teléfono</label><input id=""eTel"" type=""text"" class=""form-control form-control-sm""></div>
                    <div class=""col-md-12""><label class=""form-label small"">Dirección</label><input id=""eDir"" type=""text"" class=""form-control form-control-sm""></div>
                    <div class=""col-md-4""><label class=""form-label small"">Ciudad</label><input id=""eCiudad"" type=""text"" class=""form-control form-control-sm""></div>
                    <div class=""col-md-4""><label class=""form-label small"">Estado</label><input id=""eEstadoGeo"" type=""text"" class=""form-control form-control-sm""></div>
                    <div class=""col-md-4""><label class=""form-label small"">CP</label><input id=""eCP"" type=""text"" class=""form-control form-control-sm""></div>
                    <div class=""col-md-4""><label class=""form-label small"">Sitio web</label><input id=""eWeb"" type=""text"" class=""form-control form-control-sm"" placeholder=""https://...""></div>
                    <div class=""col-md-4""><label class=""form-label small"">Asignado a</label><input id=""eAsignado"" type=""text"" class=""form-control form-control-sm""></div>
                    <div class=""col-md-4""><label class=""form-label small"">Estatus</label><select id=""eEstatus"" class=""form-select form-select-sm"">
                        <option value=""ACTIVA"">Activa</option><option value=""INACTIVA"">Inactiva</option><option value=""PROSPECTO"">Prospecto</option>
                    </select></div>
                </div>
                <div class=""alert alert-danger d-none mt-2"" id=""eError""></div>
            </div>
            <div class=""modal-footer"">
                <button type=""button"" class=""btn btn-secondary btn-sm"" data-bs-dismiss=""modal"">Cancelar</button>
                <button type=""button"" id=""btnGuardar"" class=""btn btn-primary btn-sm"">Guardar</button>
            </div>
        </div>
    </div>
</div>

");
#nullable restore
#line 108 "C:\proyectos_enlace\EnlaceComercialPro\Views\Crm\Empresas\Index.cshtml"
Write(Html.AntiForgeryToken());

#line default
#line hidden
#nullable disable
            WriteLiteral("\n\n<script>\ndocument.addEventListener(\'DOMContentLoaded\', function () {\n    var token = document.querySelector(\'input[name=\"__RequestVerificationToken\"]\').value;\n    var modal = new bootstrap.Modal(document.getElementById(\'modalEmpresa\'));\n    var qsTab = \'");
#nullable restore
#line 113 "C:\proyectos_enlace\EnlaceComercialPro\Views\Crm\Empresas\Index.cshtml"
                 Write(Html.Raw(qsT));

#line default
#line hidden
#nullable disable
            WriteLiteral(@"';

    function esc(s) { return (s == null ? '' : String(s)).replace(/[&<>""']/g, c => ({'&':'&amp;','<':'&lt;','>':'&gt;','""':'&quot;',""'"":'&#39;'})[c]); }
    function fmtFecha(d) { if (!d) return '—'; try { var dt = new Date(d); return dt.getDate()+'/'+(dt.getMonth()+1)+'/'+dt.getFullYear(); } catch { return d; } }

    // ─── Avatar circular con iniciales y color hash ────────────
    var coloresAvatar = ['#2563eb','#7c3aed','#dc2626','#f59e0b','#16a34a','#0ea5e9','#db2777','#0e7490','#9333ea','#65a30d'];
    function colorPara(s) {
        if (!s) return '#64748b';
        var h = 0; for (var i=0;i<s.length;i++) h = ((h<<5)-h) + s.charCodeAt(i);
        return coloresAvatar[Math.abs(h) % coloresAvatar.length];
    }
    function iniciales(razon) {
        if (!razon) return '?';
        var partes = razon.trim().split(/\s+/);
        var i = (partes[0]||'')[0] || '';
        var j = (partes.length > 1 ? partes[1][0] : (partes[0][1] || '')) || '';
        return (i + j).toUpperCase();
    }

    function abrirEnTab(url, titulo, icono) {
        var tabMgr = (window.self !== window.top && window.parent && window.parent.TabManager) ? window.parent.TabManager : (window.TabManager || null);
        if (tabMgr && tabMgr.openTab) {
            var tabId = 'tab-' + btoa(url).replace(/[^a-zA-Z0-9]/g, '');
            tabMgr.openTab(tabId, url, titulo, '<i class=""bi '+icono+'""></i>');
        } else {
            window.location.assign(url + qsTab);
        }
    }

    async function cargar() {
        var texto = document.getElementById('fTexto').value;
        var sector = document.getElementById('fSector').value;
        var estatus = document.getElementById('fEstatus').value;
        var tbody = document.getElementById('tbody');
        tbody.innerHTML = '<tr><td colspan=""7"" class=""text-center py-4 text-muted"">Cargando...</td></tr>';
        try {
            var r = await fetch('/Crm/Empresas/api/listar?texto=' + encodeURIComponent(texto) + '&sector=' + encodeURIComponent(sector) + '&estatus=' + encodeURIComponent(estatus));
            var d = await r.json();
            if (!d.ok) throw new Error('error');

            // Poblar dropdown de sectores únicos
            var selSector = document.getElementById('fSector');
            var sectoresUnicos = [...new Set(d.rows.map(r => r.sector).filter(s => s))].sort();
            var sectorSeleccionado = selSector.value;
            selSector.innerHTML = '<option value="""">Todos los sectores</option>'
                + sectoresUnicos.map(s => `<option value=""${esc(s)}""${s === sectorSeleccionado ? ' selected' : ''}>${esc(s)}</option>`).join('');

            if (!d.rows.length) {
                tbody.innerHTML = '<tr><td colspan=""7"" class=""text-center py-4 text-muted"">Sin empresas. Crea la primera con ""Nueva empresa"" o sincroniza desde LORLEREL.</td></tr>';
                return;
            }

            tbody.innerHTML = d.rows.map(e => {
                var ini = iniciales(e.razonSocial);
                var color = colorPara(e.razonSocial);
                var webShort = (e.sitioWeb || '').replace(/^https?:\/\//,'').replace(/\/$/,'');
                var webHref = e.sitioWeb ? (e.sitioWeb.startsWith('http') ? e.sitioWeb : 'https://' + e.sitioWeb) : '';
                return `
                <tr class=""emp-row"">
                    <td class=""ps-3 py-2"">
                        <div class=""d-flex align-items-center gap-2"">
                            <span class=""emp-avatar"" style=""background:${color}"">${ini}</span>
                            <div>
                                <div class=""fw-semibold"">${esc(e.razonSocial)}</div>
                                ${e.nombreComercial ? '<div class=""small text-muted"">'+esc(e.nombreComercial)+'</div>' : ''}
                            </div>
                        </div>
                    </td>
                    <td>${e.rfc ? '<span class=""rfc-chip"">'+esc(e.rfc)+'</span>' : '<span class=""text-muted small"">—</span>'}</td>
                    <td><i class=""bi bi-geo-alt col-icon""></i>${esc(e.ciudad || '—')}</td>
                    <td>${webShort ? '<a href=""'+esc(webHref)+'"" target=""_blank"" class=""web-link""><i class=""bi bi-globe col-icon""></i>'+esc(webShort)+'</a>' : '<span class=""text-muted small"">—</span>'}</td>
                    <td>${e.telefono ? '<i class=""bi bi-telephone col-icon""></i><span class=""small"">'+esc(e.telefono)+'</span>' : '<span class=""text-muted small"">—</span>'}</td>
                    <td class=""small text-muted"">${fmtFecha(e.fechaCreacion)}</td>
                    <td class=""pe-3 text-end acciones-cell"">
                        <button class=""btn-360 btn-vista"" data-id=""${e.idEmpresa}"" title=""Vista 360°""><i class=""bi bi-eye me-1""></i>360°</button>
                        <button class=""btn-icon productos btn-productos"" data-id=""${e.idEmpresa}"" title=""Cotizaciones y licencias""><i class=""bi bi-box-seam""></i></button>
                        <button class=""btn-icon contactos btn-contactos"" data-id=""${e.idEmpresa}"" title=""Contactos""><i class=""bi bi-people""></i></button>
                        <button class=""btn-icon btn-edit"" data-id=""${e.idEmpresa}"" title=""Editar""><i class=""bi bi-pencil""></i></button>
                        <button class=""btn-icon danger btn-eliminar"" data-id=""${e.idEmpresa}"" data-name=""${esc(e.razonSocial)}"" title=""Eliminar""><i class=""bi bi-trash text-danger""></i></button>
                    </td>
                </tr>`;
            }).join('');

            tbody.querySelectorAll('.btn-vista').forEach(b => b.addEventListener('click', () => abrirEnTab('/Crm/Empresas/vista360/' + b.dataset.id, 'Empresa 360°', 'bi-building')));
            tbody.querySelectorAll('.btn-productos').forEach(b => b.addEventListener('click', () => abrirEnTab('/Crm/Empresas/vista360/' + b.dataset.id + '?tab=productos', 'Productos', 'bi-box-seam')));
            tbody.querySelectorAll('.btn-contactos').forEach(b => b.addEventListener('click', () => abrirEnTab('/Crm/Empresas/vista360/' + b.dataset.id + '?tab=contactos', 'Contactos', 'bi-people')));
            tbody.querySelectorAll('.btn-edit').forEach(b => b.addEventListener('click', () => abrirEdicion(b.dataset.id)));
            tbody.querySelectorAll('.btn-eliminar').forEach(b => b.addEventListener('click', () => eliminar(b.dataset.id, b.dataset.name)));
        } catch (e) {
            tbody.innerHTML = '<tr><td colspan=""7"" class=""text-center py-3 text-danger"">Error al cargar: ' + esc(e.message) + '</td></tr>';
        }
    }

    function limpiar() {
        document.getElementById('eId').value = '';
        ['eRazon','eRFC','eComercial','eSector','eEmail','eTel','eDir','eCiudad','eEstadoGeo','eCP','eWeb','eAsignado'].forEach(id => document.getElementById(id).value = '');
        document.getElementById('eEstatus').value = 'ACTIVA';
        document.getElementById('eError').classList.add('d-none');
    }

    async function abrirEdicion(id) {
        limpiar();
        try {
            var r = await fetch('/Crm/Empresas/api/' + id);
            var d = await r.json();
            if (!d.ok) throw new Error();
            var e = d.empresa;
            document.getElementById('eId').value = e.idEmpresa;
            document.getElementById('eRazon').value = e.razonSocial || '';
            document.getElementById('eRFC').value = e.rfc || '';
            document.getElementById('eComercial').value = e.nombreComercial || '';
            document.getElementById('eSector').value = e.sector || '';
            document.getElementById('eEmail').value = e.email || '';
            document.getElementById('eTel').value = e.telefono || '';
            document.getElementById('eDir').value = e.direccion || '';
            document.getElementById('eCiudad').value = e.ciudad || '';
            document.getElementById('eEstadoGeo').value = e.estado || '';
            document.getElementById('eCP').value = e.codigoPostal || '';
            document.getElementById('eWeb').value = e.sitioWeb || '';
            document.getElementById('eAsignado').value = e.asignadoA || '';
            document.getElementById('eEstatus').value = e.estatus || 'ACTIVA';
            modal.show();
        } catch { alert('No se pudo cargar la empresa'); }
    }

    async function eliminar(id, nombre) {
        if (!confirm('¿Eliminar la empresa ""' + nombre + '""?\n\nSe eliminarán también sus contactos y referencias en el CRM.')) return;
        try {
            var r = await fetch('/Crm/Empresas/api/' + id + '/eliminar', { method:'POST', headers:{'RequestVerificationToken':token} });
            var d = await r.json();
            if (!d.ok) throw new Error(d.error || 'Error');
            cargar();
        } catch (e) { alert('No se pudo eliminar: ' + e.message); }
    }

    async function sincronizar() {
        var btn = document.getElementById('btnSincronizar');
        var box = document.getElementById('syncResult');
        var originalHtml = btn.innerHTML;
        btn.innerHTML = '<i class=""bi bi-arrow-repeat me-1 sync-pulse""></i>Sincronizando...';
        btn.disabled = true;
        box.classList.add('d-none');
        try {
            var r = await fetch('/Crm/Empresas/api/sincronizar-lorlerel', { method:'POST', headers:{'RequestVerificationToken':token} });
            var d = await r.json();
            if (!d.ok) {
                box.className = 'alert alert-danger small mb-3';
                box.textContent = 'Error: ' + (d.error || 'desconocido');
                box.classList.remove('d-none');
                return;
            }
            var res = d.resumen;
            box.className = 'alert alert-success small mb-3';
            box.innerHTML = '<i class=""bi bi-check-circle me-1""></i>Sincronización exitosa: <strong>'+(res.nuevas||0)+'</strong> nuevas, <strong>'+(res.actualizadas||0)+'</strong> actualizadas, <strong>'+(res.sinRFC||0)+'</strong> omitidas (sin RFC). Total procesadas: '+(res.procesadas||0)+'.';
            box.classList.remove('d-none');
            cargar();
        } catch (e) {
            box.className = 'alert alert-danger small mb-3';
            box.textContent = 'Error de red: ' + e.message;
            box.classList.remove('d-none');
        } finally {
            btn.innerHTML = originalHtml;
            btn.disabled = false;
        }
    }

    document.getElementById('btnNueva').addEventListener('click', () => { limpiar(); modal.show(); });
    document.getElementById('btnSincronizar').addEventListener('click', sincronizar);
    document.getElementById('fEstatus').addEventListener('change', cargar);
    document.getElementById('fSector').addEventListener('change', cargar);
    document.getElementById('fTexto').addEventListener('input', cargar);

    document.getElementById('btnGuardar').addEventListener('click', async function () {
        var err = document.getElementById('eError'); err.classList.add('d-none');
        var razon = document.getElementById('eRazon').value.trim();
        if (!razon) { err.textContent = 'Razón social requerida'; err.classList.remove('d-none'); return; }
        this.disabled = true;
        try {
            var idTxt = document.getElementById('eId').value;
            var body = {
                idEmpresa: idTxt ? parseInt(idTxt, 10) : null,
                razonSocial: razon,
                rfc: (document.getElementById('eRFC').value.trim().toUpperCase() || null),
                nombreComercial: document.getElementById('eComercial').value.trim() || null,
                sector: document.getElementById('eSector').value.trim() || null,
                email: document.getElementById('eEmail').value.trim() || null,
                telefono: document.getElementById('eTel').value.trim() || null,
                direccion: document.getElementById('eDir').value.trim() || null,
                ciudad: document.getElementById('eCiudad').value.trim() || null,
                estado: document.getElementById('eEstadoGeo').value.trim() || null,
                codigoPostal: document.getElementById('eCP').value.trim() || null,
                sitioWeb: document.getElementById('eWeb').value.trim() || null,
                asignadoA: document.getElementById('eAsignado').value.trim() || null,
                estatus: document.getElementById('eEstatus').value
            };
            var r = await fetch('/Crm/Empresas/api/guardar', {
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

    cargar();
});
</script>
");
        }

        #line default
        #line hidden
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
