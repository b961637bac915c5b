#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_Crm_Actividades_Index), @"mvc.1.0.view", @"/Views/Crm/Actividades/Index.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line default
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;
    #nullable restore
    #line 1 "C:\PROYECTOS\EnlaceDashboard\Views\_ViewImports.cshtml"
    using EnlaceComercialPro;

    #line default
    #line hidden
    #nullable disable
    #nullable restore
    #line 2 "C:\PROYECTOS\EnlaceDashboard\Views\_ViewImports.cshtml"
    using EnlaceComercialPro.Models;

    #line default
    #line hidden
    #nullable disable
    #nullable restore
    #line 7 "C:\PROYECTOS\EnlaceDashboard\Views\_ViewImports.cshtml"

    #line default
    #line hidden
    #nullable disable
    #nullable restore
    #line 9 "C:\PROYECTOS\EnlaceDashboard\Views\_ViewImports.cshtml"

    #line default
    #line hidden
    #nullable disable
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Crm/Actividades/Index.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_Crm_Actividades_Index : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<object>
    {
        #pragma warning disable 1998
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
            #nullable restore
#line (2,2)-(9,1) 1 "C:\PROYECTOS\EnlaceDashboard\Views\Crm\Actividades\Index.cshtml"
  
    Layout = "~/Views/Shared/_Layout.cshtml";

#line default
#line hidden
#nullable disable
            WriteLiteral(@"
<style>
    .act-pill { border-radius: 999px; padding: 5px 14px; font-size: 0.8rem; font-weight: 500; border: 1.5px solid transparent; background: transparent; cursor: pointer; }
    .act-pill:hover { background: #f1f5f9; }
    .act-pill.active { color: #fff; }
    .act-pill.f-todas { border-color: #475569; color: #475569; }
    .act-pill.f-todas.active { background: #475569; color: #fff; }
    .act-pill.f-pendientes { border-color: #2563eb; color: #2563eb; }
    .act-pill.f-pendientes.active { background: #2563eb; color: #fff; }
    .act-pill.f-vencidas { border-color: #ef4444; color: #ef4444; }
    .act-pill.f-vencidas.active { background: #ef4444; color: #fff; }
    .act-pill.f-completas { border-color: #10b981; color: #10b981; }
    .act-pill.f-completas.active { background: #10b981; color: #fff; }
    .row-vencida { background: #fef2f2 !important; }
    .row-completada { opacity: 0.55; }
    .row-completada td { text-decoration: line-through; }
    .tipo-badge { font-size: 0.7rem; padding: 3px 10px; b");
            WriteLiteral(@"order-radius: 6px; font-weight: 600; }
</style>

<div class=""container-fluid py-4"">
    <div class=""d-flex justify-content-between align-items-center mb-3"">
        <div>
            <h3 class=""mb-1""><i class=""bi bi-list-task text-primary me-2""></i>Actividades</h3>
            <p class=""text-muted mb-0 small"">Tareas, llamadas, emails, reuniones y visitas programadas con prospectos.</p>
        </div>
        <div class=""d-flex gap-2"">
            <button id=""btnAplicarPlantilla"" class=""btn btn-outline-primary""><i class=""bi bi-magic me-1""></i>Aplicar plantilla</button>
            <button id=""btnNuevo"" class=""btn btn-primary""><i class=""bi bi-plus-lg me-1""></i>Nueva actividad</button>
        </div>
    </div>

    <!-- Pills de filtro -->
    <div class=""d-flex gap-2 mb-3 flex-wrap align-items-center"">
        <button type=""button"" class=""act-pill f-pendientes active"" data-estado=""PENDIENTE"">Pendientes</button>
        <button type=""button"" class=""act-pill f-vencidas"" data-estado=""VENCIDA"">Vencidas</button>
        ");
            WriteLiteral(@"<button type=""button"" class=""act-pill f-completas"" data-estado=""COMPLETADO"">Completadas</button>
        <button type=""button"" class=""act-pill f-todas"" data-estado=""TODAS"">Todas</button>

        <select id=""fTipo"" class=""form-select form-select-sm ms-3"" style=""max-width:160px"">
            <option value="""">Todos los tipos</option>
            <option value=""Llamada"">Llamada</option>
            <option value=""Email"">Email</option>
            <option value=""Reunion"">Reunión</option>
            <option value=""Visita"">Visita</option>
        </select>

        <button id=""btnRefrescar"" class=""btn btn-sm btn-outline-secondary ms-auto""><i class=""bi bi-arrow-clockwise""></i></button>
    </div>

    <div class=""card border-0 shadow-sm"">
        <div class=""table-responsive"">
            <table class=""table table-hover mb-0 align-middle"">
                <thead class=""table-light"">
                    <tr>
                        <th class=""ps-3"" style=""width:50px""></th>
                        <th>Asunto</th>
                        <th>Tipo</th>
                        <th>Prospecto</th>
          ");
            WriteLiteral(@"              <th>Programada</th>
                        <th class=""text-center"">Duración</th>
                        <th class=""pe-3 text-end"">Acciones</th>
                    </tr>
                </thead>
                <tbody id=""tbody""><tr><td colspan=""7"" class=""text-center py-3 text-muted"">Cargando...</td></tr></tbody>
            </table>
        </div>
    </div>
</div>

<!-- Modal Actividad -->
<div class=""modal fade"" id=""modalAct"" tabindex=""-1"">
    <div class=""modal-dialog modal-lg"">
        <div class=""modal-content"">
            <div class=""modal-header"">
                <h5 class=""modal-title"">Actividad</h5>
                <button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button>
            </div>
            <div class=""modal-body"">
                <input type=""hidden"" id=""aId"">
                <div class=""row g-2"">
                    <div class=""col-md-4"">
                        <label class=""form-label small"">Tipo *</label>
                        <select id=""aTipo"" class=""form-select form-select-sm"">
                    ");
            WriteLiteral(@"        <option>Llamada</option><option>Email</option><option>Reunion</option><option>Visita</option>
                        </select>
                    </div>
                    <div class=""col-md-5"">
                        <label class=""form-label small"">Prospecto *</label>
                        <select id=""aProspecto"" class=""form-select form-select-sm"">
                            <option value="""">— seleccione —</option>
                        </select>
                    </div>
                    <div class=""col-md-3"">
                        <label class=""form-label small"">Duración (min)</label>
                        <input id=""aDuracion"" type=""number"" min=""0"" value=""30"" class=""form-control form-control-sm"">
                    </div>
                    <div class=""col-md-12"">
                        <label class=""form-label small"">Asunto</label>
                        <input id=""aAsunto"" type=""text"" class=""form-control form-control-sm"">
       ");
            WriteLiteral(@"             </div>
                    <div class=""col-md-12"">
                        <label class=""form-label small"">Notas</label>
                        <textarea id=""aNotas"" rows=""3"" class=""form-control form-control-sm""></textarea>
                    </div>
                    <div class=""col-md-6"">
                        <label class=""form-label small"">Fecha programada *</label>
                        <input id=""aFecha"" type=""datetime-local"" class=""form-control form-control-sm"">
                    </div>
                    <div class=""col-md-6 d-flex align-items-end"">
                        <div class=""form-check"">
                            <input id=""aCompletado"" type=""checkbox"" class=""form-check-input"">
                            <label class=""form-check-label small"" for=""aCompletado"">Marcar como completada</label>
                        </div>
                    </div>
                </div>
                <div class=""alert alert-danger d-none mt-2"" id=""a");
            WriteLiteral("Error\"></div>\r\n            </div>\r\n            <div class=\"modal-footer\">\r\n                <button class=\"btn btn-secondary btn-sm\" data-bs-dismiss=\"modal\">Cancelar</button>\r\n                <button id=\"btnGuardar\" class=\"btn btn-primary btn-sm\">Guardar</button>\r\n            </div>\r\n        </div>\r\n    </div>\r\n</div>\r\n\r\n<!-- Modal Aplicar Plantilla -->\r\n<div class=\"modal fade\" id=\"modalPlantilla\" tabindex=\"-1\">\r\n    <div class=\"modal-dialog\">\r\n        <div class=\"modal-content\">\r\n            <div class=\"modal-header\">\r\n                <h5 class=\"modal-title\"><i class=\"bi bi-magic me-1\"></i>Aplicar plantilla de actividad</h5>\r\n                <button type=\"button\" class=\"btn-close\" data-bs-dismiss=\"modal\"></button>\r\n            </div>\r\n            <div class=\"modal-body\">\r\n                <p class=\"small text-muted\">Crea una actividad con datos pre-rellenados desde una plantilla (configurada en Configuración CRM).</p>\r\n                <label class=\"form-label small\">Plantilla *</label>\r\n          ");
            WriteLiteral(@"      <select id=""apPlantilla"" class=""form-select form-select-sm mb-2""><option value="""">— seleccione —</option></select>
                <label class=""form-label small"">Prospecto *</label>
                <select id=""apProspecto"" class=""form-select form-select-sm""><option value="""">— seleccione —</option></select>
                <div class=""alert alert-danger d-none mt-2"" id=""apError""></div>
            </div>
            <div class=""modal-footer"">
                <button class=""btn btn-secondary btn-sm"" data-bs-dismiss=""modal"">Cancelar</button>
                <button id=""btnAplicar"" class=""btn btn-primary btn-sm"">Crear actividad</button>
            </div>
        </div>
    </div>
</div>

");
#nullable restore
#line (180,1)-(185,299) 1 "C:\PROYECTOS\EnlaceDashboard\Views\Crm\Actividades\Index.cshtml"
Write(Html.AntiForgeryToken());

#line default
#line hidden
#nullable disable
            WriteLiteral(@"
<script>
document.addEventListener('DOMContentLoaded', function () {
    var token = document.querySelector('input[name=""__RequestVerificationToken""]').value;
    var modal = new bootstrap.Modal(document.getElementById('modalAct'));
    var modalPlant = new bootstrap.Modal(document.getElementById('modalPlantilla'));
    var estadoActual = 'PENDIENTE';
    function esc(s) { return (s == null ? '' : String(s)).replace(/[&<>\""']/g, c => ({'&':'&amp;','<':'&lt;','>':'&gt;','""':'&quot;',""'"":'&#39;'})[c]); }
    function fmtFechaHora(d) { if (!d) return '—'; try { return new Date(d).toLocaleString('es-MX',{dateStyle:'short',timeStyle:'short'}); } catch { return d; } }
    function tipoColor(t) { return ({Llamada:'#3b82f6',Email:'#10b981',Reunion:'#8b5cf6',Visita:'#f59e0b'})[t] || '#64748b'; }
    function tipoIcono(t) { return ({Llamada:'telephone',Email:'envelope',Reunion:'people',Visita:'geo-alt'})[t] || 'circle'; }

    async function cargarProspectos() {
        try {
            var r = await fetch('/Crm/Pipe");
            WriteLiteral(@"line/api/listar');
            var d = await r.json();
            if (!d.ok) return [];
            var html = '<option value="""">— seleccione —</option>' +
                d.rows.map(p => '<option value=""' + p.idProspecto + '"">' + esc(p.nombre) + (p.empresa ? ' — ' + esc(p.empresa) : '') + '</option>').join('');
            document.getElementById('aProspecto').innerHTML = html;
            document.getElementById('apProspecto').innerHTML = html;
        } catch {}
    }

    async function cargarPlantillas() {
        try {
            var r = await fetch('/Crm/Configuracion/api/plantillas-actividad?soloActivas=true');
            var d = await r.json();
            if (!d.rows.length) return;
            var html = '<option value="""">— seleccione —</option>' +
                d.rows.map(p => '<option value=""' + p.idPlantilla + '"">' + esc(p.nombre) + ' (' + esc(p.tipo) + ')</option>').join('');
            document.getElementById('apPlantilla').innerHTML = html;
        } catch {}
    }

    async function c");
            WriteLiteral(@"argar() {
        var tbody = document.getElementById('tbody');
        tbody.innerHTML = '<tr><td colspan=""7"" class=""text-center py-3 text-muted"">Cargando...</td></tr>';
        try {
            var qs = 'estado=' + estadoActual;
            var tipo = document.getElementById('fTipo').value;
            if (tipo) qs += '&tipo=' + encodeURIComponent(tipo);
            var r = await fetch('/Crm/Actividades/api/listar?' + qs);
            var d = await r.json();
            if (!d.ok) throw new Error();
            if (!d.rows.length) { tbody.innerHTML = '<tr><td colspan=""7"" class=""text-center py-3 text-muted"">Sin actividades.</td></tr>'; return; }
            var ahora = new Date();
            tbody.innerHTML = d.rows.map(a => {
                var fechaProg = new Date(a.fechaProgramada);
                var vencida = !a.completado && fechaProg < ahora;
                var rowCls = a.completado ? 'row-completada' : (vencida ? 'row-vencida' : '');
                var prospecto = a.prospectoNombre ? esc(a.pros");
            WriteLiteral(@"pectoNombre) + (a.prospectoEmpresa ? ' <span class=""small text-muted"">' + esc(a.prospectoEmpresa) + '</span>' : '') : '—';
                return `
                <tr class=""${rowCls}"">
                    <td class=""ps-3 text-center"">
                        ${a.completado
                            ? '<button class=""btn btn-sm btn-link p-0 btn-reabrir"" data-id=""' + a.idActividad + '"" title=""Reabrir""><i class=""bi bi-arrow-counterclockwise text-success""></i></button>'
                            : '<button class=""btn btn-sm btn-link p-0 btn-completar"" data-id=""' + a.idActividad + '"" title=""Marcar completada""><i class=""bi bi-square text-muted""></i></button>'}
                    </td>
                    <td>${esc(a.asunto || '(sin asunto)')}${vencida ? ' <span class=""badge bg-danger ms-1"">VENCIDA</span>' : ''}</td>
                    <td><span class=""tipo-badge text-white"" style=""background:${tipoColor(a.tipo)}""><i class=""bi bi-${tipoIcono(a.tipo)} me-1""></i>${esc(a.tipo)}</span></td>
                    <");
            WriteLiteral(@"td class=""small"">${prospecto}</td>
                    <td class=""small"">${fmtFechaHora(a.fechaProgramada)}</td>
                    <td class=""text-center small"">${a.duracionMinutos || '—'} min</td>
                    <td class=""pe-3 text-end"">
                        <button class=""btn btn-sm btn-outline-secondary btn-edit"" data-id=""${a.idActividad}""><i class=""bi bi-pencil""></i></button>
                        <button class=""btn btn-sm btn-outline-danger btn-del"" data-id=""${a.idActividad}""><i class=""bi bi-trash""></i></button>
                    </td>
                </tr>`;
            }).join('');
            tbody.querySelectorAll('.btn-completar').forEach(b => b.addEventListener('click', () => completar(b.dataset.id)));
            tbody.querySelectorAll('.btn-reabrir').forEach(b => b.addEventListener('click', () => reabrir(b.dataset.id)));
            tbody.querySelectorAll('.btn-edit').forEach(b => b.addEventListener('click', () => editar(b.dataset.id)));
            tbody.querySelectorAll('.btn-del");
            WriteLiteral(@"').forEach(b => b.addEventListener('click', () => eliminar(b.dataset.id)));
        } catch {
            tbody.innerHTML = '<tr><td colspan=""7"" class=""text-center py-3 text-danger"">Error.</td></tr>';
        }
    }

    function limpiar() {
        document.getElementById('aId').value = '';
        document.getElementById('aTipo').value = 'Llamada';
        document.getElementById('aProspecto').value = '';
        document.getElementById('aDuracion').value = 30;
        document.getElementById('aAsunto').value = '';
        document.getElementById('aNotas').value = '';
        document.getElementById('aCompletado').checked = false;
        var now = new Date(); now.setMinutes(now.getMinutes() - now.getTimezoneOffset());
        document.getElementById('aFecha').value = now.toISOString().slice(0, 16);
        document.getElementById('aError').classList.add('d-none');
    }

    async function editar(id) {
        limpiar();
        try {
            var r = await fetch('/Crm/Actividades/api/' + id);
        ");
            WriteLiteral(@"    var d = await r.json();
            if (!d.ok) throw new Error();
            var a = d.actividad;
            document.getElementById('aId').value = a.idActividad;
            document.getElementById('aTipo').value = a.tipo;
            document.getElementById('aProspecto').value = a.idProspecto;
            document.getElementById('aDuracion').value = a.duracionMinutos || 30;
            document.getElementById('aAsunto').value = a.asunto || '';
            document.getElementById('aNotas').value = a.notas || '';
            document.getElementById('aCompletado').checked = a.completado;
            var dt = new Date(a.fechaProgramada);
            dt.setMinutes(dt.getMinutes() - dt.getTimezoneOffset());
            document.getElementById('aFecha').value = dt.toISOString().slice(0, 16);
            modal.show();
        } catch { alert('No se pudo cargar la actividad'); }
    }

    async function eliminar(id) {
        if (!confirm('¿Eliminar actividad #' + id + '?')) return;
        await fetch('/Crm/");
            WriteLiteral(@"Actividades/api/' + id + '/eliminar', { method: 'POST', headers: { 'RequestVerificationToken': token } });
        cargar();
    }

    async function completar(id) {
        await fetch('/Crm/Actividades/api/' + id + '/completar', { method: 'POST', headers: { 'RequestVerificationToken': token } });
        cargar();
    }

    async function reabrir(id) {
        await fetch('/Crm/Actividades/api/' + id + '/reabrir', { method: 'POST', headers: { 'RequestVerificationToken': token } });
        cargar();
    }

    // Pills de filtro
    document.querySelectorAll('[data-estado]').forEach(p => {
        p.addEventListener('click', function () {
            document.querySelectorAll('[data-estado]').forEach(x => x.classList.remove('active'));
            this.classList.add('active');
            estadoActual = this.dataset.estado;
            cargar();
        });
    });
    document.getElementById('fTipo').addEventListener('change', cargar);
    document.getElementById('btnRefrescar').addEventListener('click',");
            WriteLiteral(@" cargar);
    document.getElementById('btnNuevo').addEventListener('click', () => { limpiar(); modal.show(); });
    document.getElementById('btnAplicarPlantilla').addEventListener('click', () => {
        document.getElementById('apError').classList.add('d-none');
        document.getElementById('apPlantilla').value = '';
        document.getElementById('apProspecto').value = '';
        modalPlant.show();
    });

    document.getElementById('btnGuardar').addEventListener('click', async function () {
        var err = document.getElementById('aError'); err.classList.add('d-none');
        var idProsp = parseInt(document.getElementById('aProspecto').value, 10);
        var fecha = document.getElementById('aFecha').value;
        if (!idProsp) { err.textContent = 'Selecciona prospecto'; err.classList.remove('d-none'); return; }
        if (!fecha) { err.textContent = 'Fecha programada requerida'; err.classList.remove('d-none'); return; }
        this.disabled = true;
        try {
            var idTxt = docu");
            WriteLiteral(@"ment.getElementById('aId').value;
            var body = {
                idActividad: idTxt ? parseInt(idTxt, 10) : null,
                idProspecto: idProsp,
                tipo: document.getElementById('aTipo').value,
                fechaProgramada: fecha,
                asunto: document.getElementById('aAsunto').value.trim() || null,
                notas: document.getElementById('aNotas').value.trim() || null,
                completado: document.getElementById('aCompletado').checked,
                duracionMinutos: parseInt(document.getElementById('aDuracion').value, 10) || null
            };
            var r = await fetch('/Crm/Actividades/api/guardar', { method: 'POST', headers: { 'Content-Type': 'application/json', 'RequestVerificationToken': token }, body: JSON.stringify(body) });
            var d = await r.json();
            if (!d.ok) throw new Error(d.error || 'Error');
            modal.hide();
            cargar();
        } catch (e) { err.textContent = e.message; err.classList.remov");
            WriteLiteral(@"e('d-none'); }
        finally { this.disabled = false; }
    });

    document.getElementById('btnAplicar').addEventListener('click', async function () {
        var err = document.getElementById('apError'); err.classList.add('d-none');
        var idPlant = parseInt(document.getElementById('apPlantilla').value, 10);
        var idProsp = parseInt(document.getElementById('apProspecto').value, 10);
        if (!idPlant || !idProsp) { err.textContent = 'Plantilla y prospecto requeridos'; err.classList.remove('d-none'); return; }
        this.disabled = true;
        try {
            var r = await fetch('/Crm/Actividades/api/aplicar-plantilla', {
                method: 'POST',
                headers: { 'Content-Type': 'application/json', 'RequestVerificationToken': token },
                body: JSON.stringify({ idProspecto: idProsp, idPlantilla: idPlant })
            });
            var d = await r.json();
            if (!d.ok) throw new Error(d.error || 'Error');
            modalPlant.hide();
          ");
            WriteLiteral(@"  cargar();
        } catch (e) { err.textContent = e.message; err.classList.remove('d-none'); }
        finally { this.disabled = false; }
    });

    (async function () {
        await cargarProspectos();
        await cargarPlantillas();
        await cargar();
    })();
});
</script>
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
