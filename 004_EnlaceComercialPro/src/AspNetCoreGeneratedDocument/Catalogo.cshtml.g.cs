#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_Crm_Polizas_Catalogo), @"mvc.1.0.view", @"/Views/Crm/Polizas/Catalogo.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line default
    using global::System;
    using global::System.Collections.Generic;
    using global::System.Linq;
    using global::System.Threading.Tasks;
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;
    using SynoBex;

    #line default

    #line default
    using Dapper;

    #line default

    #line default

    #line default

    #line default
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Crm/Polizas/Catalogo.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_Crm_Polizas_Catalogo : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<object>
    {
        #line hidden
        #pragma warning disable 1998
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
            Layout = "~/Views/Shared/_Layout.cshtml";
            WriteLiteral("\n<style>\n    .plan-card { background:#fff; border:1px solid #e2e8f0; border-radius:12px; padding:18px; margin-bottom:12px; position:relative; transition:.15s }\n    .plan-card:hover { box-shadow:0 4px 12px rgba(15,23,42,.08) }\n    .plan-card.archivado { opacity:.55; background:#f8fafc }\n    .plan-color-bar { position:absolute; top:0; left:0; bottom:0; width:6px; border-radius:12px 0 0 12px }\n    .plan-codigo { font-family:\'Cascadia Code\',Consolas,monospace; font-size:.7rem; color:#64748b; background:#f1f5f9; padding:2px 6px; border-radius:4px }\n    .plan-pricing { font-size:1.5rem; font-weight:700; color:#0f172a }\n    .plan-extra { font-size:.78rem; color:#64748b }\n    .field-row { display:flex; align-items:center; gap:8px; font-size:.82rem; color:#475569 }\n    .field-row i { width:18px; color:#94a3b8 }\n</style>\n\n<div class=\"container-fluid py-3\">\n    <div class=\"d-flex justify-content-between align-items-end mb-3\">\n        <div>\n            <h3 class=\"mb-1\"><i class=\"bi bi-collection te" +
"xt-primary me-2\"></i>Catálogo de plantillas</h3>\n            <p class=\"text-muted mb-0 small\">Plantillas pre-configuradas para crear pólizas más rápido y consistentes.</p>\n        </div>\n        <div class=\"d-flex gap-2\">\n            <a href=\"/Crm/Polizas\" class=\"btn btn-outline-secondary btn-sm\"><i class=\"bi bi-arrow-left me-1\"></i>Volver a pólizas</a>\n            <div class=\"form-check form-switch align-self-center mb-0 ms-2\">\n                <input id=\"incluirInactivos\" class=\"form-check-input\" type=\"checkbox\">\n                <label class=\"form-check-label small\">Incluir archivados</label>\n            </div>\n            <button class=\"btn btn-primary btn-sm\" onclick=\"nuevoPlan()\"><i class=\"bi bi-plus-lg me-1\"></i>Nueva plantilla</button>\n        </div>\n    </div>\n\n    <div id=\"lista\" class=\"row g-3\">\n        <div class=\"col-12 text-center text-muted py-5\"><i class=\"bi bi-hourglass-split\"></i> Cargando...</div>\n    </div>\n</div>\n\n<!-- Modal Editor plan -->\n<div class=\"modal fade\" id=\"modalPlan\" tabindex=\"-1\">\n    <div class=\"modal-dialog modal-lg\">\n  " +
"      <div class=\"modal-content\">\n            <div class=\"modal-header\"><h5 class=\"modal-title\" id=\"planTitulo\">Nueva plantilla</h5><button type=\"button\" class=\"btn-close\" data-bs-dismiss=\"modal\"></button></div>\n            <div class=\"modal-body\">\n                <input type=\"hidden\" id=\"plId\" value=\"0\">\n                <div class=\"row g-2\">\n                    <div class=\"col-md-4\"><label class=\"form-label small\">Código *</label><input id=\"plCodigo\" type=\"text\" class=\"form-control form-control-sm\" placeholder=\"Ej.: PLAT_ANUAL\"></div>\n                    <div class=\"col-md-8\"><label class=\"form-label small\">Nombre *</label><input id=\"plNombre\" type=\"text\" class=\"form-control form-control-sm\" placeholder=\"Ej.: Platino Anual\"></div>\n                    <div class=\"col-md-12\"><label class=\"form-label small\">Descripción</label><textarea id=\"plDescripcion\" class=\"form-control form-control-sm\" rows=\"2\"></textarea></div>\n\n                    <div class=\"col-md-4\"><label class=\"form-label small\">Tipo de póliza *</label><select id=\"plTipo\" class=\"fo" +
"rm-select form-select-sm\">\n                        <option value=\"Soporte Ilimitado\">Soporte Ilimitado</option>\n                        <option value=\"Bolsa de Horas\">Bolsa de Horas</option>\n                        <option value=\"Por Evento\">Por Evento</option>\n                    </select></div>\n                    <div class=\"col-md-4\"><label class=\"form-label small\">Nivel</label><select id=\"plNivel\" class=\"form-select form-select-sm\">\n                        <option value=\"\">—</option>\n                        <option value=\"PLATINO\">Platino</option>\n                        <option value=\"GOLD\">Gold</option>\n                        <option value=\"SILVER\">Silver</option>\n                        <option value=\"BASICO\">Básico</option>\n                    </select></div>\n                    <div class=\"col-md-4\"><label class=\"form-label small\">Ciclo facturación</label><select id=\"plCiclo\" class=\"form-select form-select-sm\">\n                        <option value=\"Men" +
"sual\">Mensual</option>\n                        <option value=\"Trimestral\">Trimestral</option>\n                        <option value=\"Anual\">Anual</option>\n                    </select></div>\n\n                    <div class=\"col-md-4\"><label class=\"form-label small\">Horas incluidas</label><input id=\"plHoras\" type=\"number\" class=\"form-control form-control-sm\" placeholder=\"vacío = ilimitado\"></div>\n                    <div class=\"col-md-4\"><label class=\"form-label small\">Tarifa periodo</label><input id=\"plTarifa\" type=\"number\" step=\"0.01\" class=\"form-control form-control-sm\"></div>\n                    <div class=\"col-md-4\"><label class=\"form-label small\">Tarifa hora extra</label><input id=\"plHoraExtra\" type=\"number\" step=\"0.01\" class=\"form-control form-control-sm\"></div>\n\n                    <div class=\"col-md-4\"><label class=\"form-label small\">Cobertura</label><input id=\"plCobertura\" type=\"text\" class=\"form-control form-control-sm\" placeholder=" +
"\"24x7, L-V 9-18...\"></div>\n                    <div class=\"col-md-4\"><label class=\"form-label small\">Vigencia (meses)</label><input id=\"plVigencia\" type=\"number\" min=\"1\" max=\"60\" value=\"12\" class=\"form-control form-control-sm\"></div>\n                    <div class=\"col-md-4\"><label class=\"form-label small\">SLA respuesta (h)</label><input id=\"plSla\" type=\"number\" min=\"0\" class=\"form-control form-control-sm\" placeholder=\"Ej.: 4\"></div>\n\n                    <div class=\"col-md-3\"><label class=\"form-label small\">Color</label><input id=\"plColor\" type=\"color\" class=\"form-control form-control-color form-control-sm\" value=\"#64748b\"></div>\n                    <div class=\"col-md-3\"><label class=\"form-label small\">Orden</label><input id=\"plOrden\" type=\"number\" value=\"100\" class=\"form-control form-control-sm\"></div>\n                    <div class=\"col-md-6 d-flex align-items-end\">\n                        <div class=\"form-check form-switch\">\n                            <input id=\"plActivo\" class=\"form-check-input\" type=\"checkbox" +
"\" checked>\n                            <label class=\"form-check-label small\">Activo</label>\n                        </div>\n                    </div>\n                </div>\n                <div class=\"alert alert-danger d-none mt-3\" id=\"plError\"></div>\n            </div>\n            <div class=\"modal-footer\">\n                <button type=\"button\" class=\"btn btn-secondary btn-sm\" data-bs-dismiss=\"modal\">Cancelar</button>\n                <button type=\"button\" class=\"btn btn-primary btn-sm\" onclick=\"guardarPlan()\">Guardar</button>\n            </div>\n        </div>\n    </div>\n</div>\n\n");
            Write(Html.AntiForgeryToken());
            WriteLiteral(@"

<script>
    function getCsrf() { var t = document.querySelector('input[name=""__RequestVerificationToken""]'); return t ? t.value : ''; }
    function esc(s) { return (s == null ? '' : String(s)).replace(/[&<>""']/g, c => ({'&':'&amp;','<':'&lt;','>':'&gt;','""':'&quot;',""'"":'&#39;'})[c]); }
    function money(n) { return n == null ? '—' : new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN'}).format(n); }

    async function cargar() {
        var cont = document.getElementById('lista');
        cont.innerHTML = '<div class=""col-12 text-center text-muted py-5""><i class=""bi bi-hourglass-split""></i> Cargando...</div>';
        try {
            var inc = document.getElementById('incluirInactivos').checked;
            var r = await fetch('/Crm/Polizas/api/catalogo?soloActivos=' + (inc ? 'false' : 'true'));
            var d = await r.json();
            if (!d.ok) throw new Error('error');
            if (!d.rows || d.rows.length === 0) {
                cont.innerHTML = '<div class=""col-12 text-center text-muted py-5"">Sin plantillas.</di" +
@"v>';
                return;
            }
            cont.innerHTML = d.rows.map(p => `
                <div class=""col-md-6 col-lg-4"">
                    <div class=""plan-card ${p.activo?'':'archivado'}"">
                        <div class=""plan-color-bar"" style=""background:${esc(p.color||'#64748b')}""></div>
                        <div class=""d-flex justify-content-between align-items-start mb-2 ms-2"">
                            <div>
                                <div class=""plan-codigo mb-1"">${esc(p.codigo)}</div>
                                <h6 class=""mb-0"">${esc(p.nombre)}</h6>
                                ${p.descripcion ? '<small class=""text-muted"">'+esc(p.descripcion)+'</small>' : ''}
                            </div>
                            <div class=""dropdown"">
                                <button class=""btn btn-sm btn-light"" data-bs-toggle=""dropdown""><i class=""bi bi-three-dots-vertical""></i></button>
                                <ul class=""dropdown-menu dropdown-menu-end shadow-sm"">
                                    <li><a class=""dropdown-item small"" href=""javascript:void(0)"" onclick=""editarPlan(${p.idPlan})""><" +
@"i class=""bi bi-pencil me-2""></i>Editar</a></li>
                                    ${p.activo ? '<li><a class=""dropdown-item small text-danger"" href=""javascript:void(0)"" onclick=""archivarPlan('+p.idPlan+')""><i class=""bi bi-archive me-2""></i>Archivar</a></li>' : ''}
                                </ul>
                            </div>
                        </div>
                        <div class=""ms-2 mb-2"">
                            <span class=""plan-pricing"">${money(p.tarifaMensual)}</span>
                            <small class=""text-muted ms-1"">/ ${esc(p.cicloFacturacion||'Mensual')}</small>
                        </div>
                        <div class=""ms-2"">
                            <div class=""field-row""><i class=""bi bi-shield""></i> ${esc(p.tipoPoliza)} ${p.nivelSoporte?'<span class=""badge bg-light text-dark ms-1"">'+esc(p.nivelSoporte)+'</span>':''}</div>
                            <div class=""field-row""><i class=""bi bi-clock""></i> ${p.horasIncluidas != null ? p.horasIncluidas + 'h incluidas' : 'Ilimitadas'} ${p.tarifaHoraExtra ? ' · extra '+money(p.tarifaHoraExtr" +
"a)+'/h' : ''}</div>\n                            <div class=\"field-row\"><i class=\"bi bi-calendar-range\"></i> ${p.vigenciaMeses}m vigencia ${p.cobertura?' · '+esc(p.cobertura):''}</div>\n                            ${p.slaHorasRespuesta != null ? '<div class=\"field-row\"><i class=\"bi bi-stopwatch\"></i> SLA respuesta '+p.slaHorasRespuesta+'h</div>' : ''}\n                        </div>\n                    </div>\n                </div>`).join('');\n        } catch (e) { cont.innerHTML = '<div class=\"col-12 text-center text-danger py-5\">Error al cargar.</div>'; }\n    }\n\n    function nuevoPlan() {\n        document.getElementById('planTitulo').textContent = 'Nueva plantilla';\n        document.getElementById('plId').value = '0';\n        ['plCodigo','plNombre','plDescripcion','plHoras','plTarifa','plHoraExtra','plCobertura','plSla'].forEach(id => document.getElementById(id).value = '');\n        document.getElementById('plTipo').value = 'Bolsa de Horas';\n        document.getElementById('plNivel').value = '';\n        document.getElementById('plCiclo').value = 'Mensual';\n        document.getElementById('" +
"plVigencia').value = '12';\n        document.getElementById('plColor').value = '#64748b';\n        document.getElementById('plOrden').value = '100';\n        document.getElementById('plActivo').checked = true;\n        document.getElementById('plError').classList.add('d-none');\n        new bootstrap.Modal(document.getElementById('modalPlan')).show();\n    }\n\n    async function editarPlan(id) {\n        try {\n            var r = await fetch('/Crm/Polizas/api/catalogo/' + id);\n            var d = await r.json();\n            if (!d.ok) throw new Error();\n            var p = d.plan;\n            document.getElementById('planTitulo').textContent = 'Editar: ' + p.nombre;\n            document.getElementById('plId').value = p.idPlan;\n            document.getElementById('plCodigo').value = p.codigo;\n            document.getElementById('plNombre').value = p.nombre;\n            document.getElementById('plDescripcion').value = p.descripcion || '';\n            document.getElementById('plTipo').value = p.tipoPoliza || 'Bolsa de Horas");
            WriteLiteral(@"';
            document.getElementById('plNivel').value = p.nivelSoporte || '';
            document.getElementById('plCiclo').value = p.cicloFacturacion || 'Mensual';
            document.getElementById('plHoras').value = p.horasIncluidas != null ? p.horasIncluidas : '';
            document.getElementById('plTarifa').value = p.tarifaMensual != null ? p.tarifaMensual : '';
            document.getElementById('plHoraExtra').value = p.tarifaHoraExtra != null ? p.tarifaHoraExtra : '';
            document.getElementById('plCobertura').value = p.cobertura || '';
            document.getElementById('plVigencia').value = p.vigenciaMeses || 12;
            document.getElementById('plSla').value = p.slaHorasRespuesta != null ? p.slaHorasRespuesta : '';
            document.getElementById('plColor').value = p.color || '#64748b';
            document.getElementById('plOrden').value = p.orden || 100;
            document.getElementById('plActivo').checked = !!p.activo;
            document.getElementById('plError').classList.add('d-none');
            new bootstrap.Modal(document.getEle" +
"mentById('modalPlan')).show();\n        } catch { alert('No se pudo cargar.'); }\n    }\n\n    async function guardarPlan() {\n        var err = document.getElementById('plError');\n        err.classList.add('d-none');\n        var body = {\n            idPlan: parseInt(document.getElementById('plId').value, 10) || 0,\n            codigo: document.getElementById('plCodigo').value.trim().toUpperCase(),\n            nombre: document.getElementById('plNombre').value.trim(),\n            descripcion: document.getElementById('plDescripcion').value || null,\n            tipoPoliza: document.getElementById('plTipo').value,\n            nivelSoporte: document.getElementById('plNivel').value || null,\n            horasIncluidas: document.getElementById('plHoras').value ? parseInt(document.getElementById('plHoras').value, 10) : null,\n            tarifaMensual: document.getElementById('plTarifa').value ? parseFloat(document.getElementById('plTarifa').value) : null,\n            tarifaHoraExtra: document.getElementById('plHoraEx" +
"tra').value ? parseFloat(document.getElementById('plHoraExtra').value) : null,\n            cobertura: document.getElementById('plCobertura').value || null,\n            cicloFacturacion: document.getElementById('plCiclo').value,\n            vigenciaMeses: parseInt(document.getElementById('plVigencia').value, 10) || 12,\n            slaHorasRespuesta: document.getElementById('plSla').value ? parseInt(document.getElementById('plSla').value, 10) : null,\n            color: document.getElementById('plColor').value,\n            orden: parseInt(document.getElementById('plOrden').value, 10) || 100,\n            activo: document.getElementById('plActivo').checked\n        };\n        if (!body.codigo || !body.nombre || !body.tipoPoliza) {\n            err.textContent = 'Código, nombre y tipo son requeridos.';\n            err.classList.remove('d-none');\n            return;\n        }\n        try {" +
"\n            var r = await fetch('/Crm/Polizas/api/catalogo/guardar', {\n                method: 'POST',\n                headers: { 'Content-Type':'application/json', 'RequestVerificationToken': getCsrf() },\n                body: JSON.stringify(body)\n            });\n            var d = await r.json();\n            if (!d.ok) { err.textContent = d.error || 'Error al guardar.'; err.classList.remove('d-none'); return; }\n            bootstrap.Modal.getInstance(document.getElementById('modalPlan')).hide();\n            cargar();\n        } catch (e) { err.textContent = e.message; err.classList.remove('d-none'); }\n    }\n\n    async function archivarPlan(id) {\n        if (!confirm('¿Archivar esta plantilla? Las pólizas existentes no se ven afectadas.')) return;\n        try {\n            await fetch(`/Crm/Polizas/api/catalogo/${id}/eliminar`, {\n                method: 'POST',\n                headers: { 'RequestVerificationToken': getCsrf() }\n            });\n            cargar();\n        } catch (e) { alert('Error: ' + e.message); }\n    }\n\n    document.getElementById('incluirInactivos').addEventListener('change', cargar);\n    document.addEventListener('DOMContentLoaded', cargar);\n</script>\n");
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
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<object> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
