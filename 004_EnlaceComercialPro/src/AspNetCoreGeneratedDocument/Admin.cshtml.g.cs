#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_Crm_Pipeline_Admin), @"mvc.1.0.view", @"/Views/Crm/Pipeline/Admin.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line default
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Builder;
    using Microsoft.AspNetCore.Hosting;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    #nullable restore
    #line 1 "C:\build\EnlaceComercialPro\Views\_ViewImports.cshtml"
    using EnlaceComercialPro;

    #line default
    #line hidden
    #nullable disable
    #nullable restore
    #line 2 "C:\build\EnlaceComercialPro\Views\_ViewImports.cshtml"
    using EnlaceComercialPro.Data;

    #line default
    #line hidden
    #nullable disable
    #nullable restore
    #line 3 "C:\build\EnlaceComercialPro\Views\_ViewImports.cshtml"
    using EnlaceComercialPro.Controllers;

    #line default
    #line hidden
    #nullable disable
    #nullable restore
    #line 4 "C:\build\EnlaceComercialPro\Views\_ViewImports.cshtml"
    using EnlaceComercialPro.Services;

    #line default
    #line hidden
    #nullable disable
    #nullable restore
    #line 5 "C:\build\EnlaceComercialPro\Views\_ViewImports.cshtml"
    using EnlaceSuite.Shared.Models;

    #line default
    #line hidden
    #nullable disable
    #nullable restore
    #line 6 "C:\build\EnlaceComercialPro\Views\_ViewImports.cshtml"
    using Google.Apis.Calendar.v3.Data;

    #line default
    #line hidden
    #nullable disable
    #nullable restore
    #line 7 "C:\build\EnlaceComercialPro\Views\_ViewImports.cshtml"

    #line default
    #line hidden
    #nullable disable
    #nullable restore
    #line 8 "C:\build\EnlaceComercialPro\Views\_ViewImports.cshtml"

    #line default
    #line hidden
    #nullable disable
    #nullable restore
    #line 9 "C:\build\EnlaceComercialPro\Views\_ViewImports.cshtml"

    #line default
    #line hidden
    #nullable disable
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Crm/Pipeline/Admin.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable restore
    internal sealed class Views_Crm_Pipeline_Admin : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    #nullable disable
    {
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
        #pragma warning disable 1998
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line 1 "C:\build\EnlaceComercialPro\Views\Crm\Pipeline\Admin.cshtml"
   
    Layout = "~/Views/Shared/_Layout.cshtml";

#line default
#line hidden
#nullable disable
            WriteLiteral(@"
<style>
    .rule-card { background:#fff; border:1px solid #e2e8f0; border-radius:10px; padding:14px; margin-bottom:8px }
    .rule-card.inactiva { opacity:.6; background:#f8fafc }
    .tipo-tag { display:inline-block; padding:2px 8px; border-radius:6px; font-size:.7rem; font-weight:600;
                background:#eff6ff; color:#1e40af; letter-spacing:.04em }
    .prob-fila { display:flex; align-items:center; gap:10px; padding:8px 12px; border-bottom:1px solid #f1f5f9 }
    .prob-etapa { min-width:160px; font-weight:600 }
    .prob-bar-wrap { flex:1; height:24px; background:#e2e8f0; border-radius:6px; overflow:hidden }
    .prob-bar { height:100%; background:linear-gradient(90deg,#dbeafe 0%,#2563eb 100%) }
    .prob-input { width:80px }
</style>

<div class=""container-fluid py-3"">
    <div class=""d-flex justify-content-between align-items-center mb-3"">
        <div>
            <h3 class=""mb-1""><i class=""bi bi-gear text-primary me-2""></i>Admin Pipeline</h3>
            <p class=""text-muted mb-0 small"">Confi");
            WriteLiteral(@"guración de routing automático de leads y probabilidades de forecast por etapa.</p>
        </div>
        <a href=""/Crm/Pipeline"" class=""btn btn-sm btn-outline-secondary""><i class=""bi bi-arrow-left me-1""></i>Volver al pipeline</a>
    </div>

    <ul class=""nav nav-tabs mb-3"" role=""tablist"">
        <li class=""nav-item""><a class=""nav-link active"" data-bs-toggle=""tab"" href=""#tabRouting"" onclick=""cargarRouting()"">Reglas de Routing</a></li>
        <li class=""nav-item""><a class=""nav-link"" data-bs-toggle=""tab"" href=""#tabForecast"" onclick=""cargarForecast()"">Probabilidades Forecast</a></li>
    </ul>

    <div class=""tab-content"">
        <!-- ─── Routing ─── -->
        <div class=""tab-pane fade show active"" id=""tabRouting"">
            <div class=""d-flex justify-content-end mb-2"">
                <button class=""btn btn-primary btn-sm"" onclick=""nuevaRegla()""><i class=""bi bi-plus-lg me-1""></i>Nueva regla</button>
            </div>
            <div id=""routingLista""><div class=""text-center text-muted py-4""><i clas");
            WriteLiteral(@"s=""bi bi-hourglass-split""></i> Cargando...</div></div>
        </div>

        <!-- ─── Forecast ─── -->
        <div class=""tab-pane fade"" id=""tabForecast"">
            <div class=""card border-0 shadow-sm"">
                <div class=""card-header bg-white"">
                    <strong>Probabilidad de cierre por etapa</strong>
                    <small class=""text-muted ms-2"">Usada por el forecast ponderado.</small>
                </div>
                <div class=""card-body"" id=""forecastLista"">
                    <div class=""text-center text-muted py-4""><i class=""bi bi-hourglass-split""></i> Cargando...</div>
                </div>
            </div>
        </div>
    </div>
</div>

<!-- Modal Regla Routing -->
<div class=""modal fade"" id=""modalRegla"" tabindex=""-1"">
    <div class=""modal-dialog modal-lg"">
        <div class=""modal-content"">
            <div class=""modal-header""><h5 class=""modal-title"" id=""reglaTitulo"">Nueva regla</h5><button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button>");
            WriteLiteral(@"</div>
            <div class=""modal-body"">
                <input type=""hidden"" id=""rId"" value=""0"">
                <div class=""row g-3"">
                    <div class=""col-md-9"">
                        <label class=""form-label small"">Nombre <span class=""text-danger"">*</span></label>
                        <input id=""rNombre"" type=""text"" class=""form-control"" placeholder=""Ej.: Leads de WEB con score>50 al equipo SDR"">
                    </div>
                    <div class=""col-md-3"">
                        <label class=""form-label small"">Orden</label>
                        <input id=""rOrden"" type=""number"" min=""1"" value=""100"" class=""form-control"">
                    </div>

                    <div class=""col-md-3"">
                        <label class=""form-label small"">Tipo asignación</label>
                        <select id=""rTipo"" class=""form-select"">
                            <option value=""ROUND_ROBIN"">Round-robin (rotativo)</option>
                            <option value=""USUARIO_FIJO"">");
            WriteLiteral(@"Usuario fijo</option>
                            <option value=""TERRITORIO"">Territorio</option>
                        </select>
                    </div>
                    <div class=""col-md-4"">
                        <label class=""form-label small"">Usuario fijo (si aplica)</label>
                        <input id=""rUsuarioFijo"" type=""text"" class=""form-control"" placeholder=""usuario.crm"">
                    </div>
                    <div class=""col-md-3"">
                        <label class=""form-label small"">ID Territorio</label>
                        <input id=""rIdTerritorio"" type=""number"" min=""1"" class=""form-control"" placeholder=""opcional"">
                    </div>
                    <div class=""col-md-2"">
                        <label class=""form-label small"">Score mínimo</label>
                        <input id=""rScoreMin"" type=""number"" min=""0"" max=""100"" class=""form-control"" placeholder=""0"">
                    </div>

                    <div class=""col-md-6"">
                        <l");
            WriteLiteral(@"abel class=""form-label small"">Origen (match exacto)</label>
                        <input id=""rOrigen"" type=""text"" class=""form-control"" placeholder=""Ej.: WEB, REFERIDO, EVENTO"">
                    </div>
                    <div class=""col-md-6"">
                        <label class=""form-label small"">Estado/Ciudad (contiene)</label>
                        <input id=""rEstado"" type=""text"" class=""form-control"" placeholder=""Ej.: Nuevo León"">
                    </div>

                    <div class=""col-md-12"">
                        <div class=""form-check form-switch"">
                            <input id=""rActiva"" class=""form-check-input"" type=""checkbox"" checked>
                            <label class=""form-check-label small"">Activa</label>
                        </div>
                    </div>
                </div>
                <div class=""alert alert-danger d-none mt-3"" id=""rError""></div>
            </div>
            <div class=""modal-footer"">
                <button type=""button"" class=""btn");
            WriteLiteral(" btn-secondary\" data-bs-dismiss=\"modal\">Cancelar</button>\n                <button type=\"button\" class=\"btn btn-primary\" onclick=\"guardarRegla()\">Guardar</button>\n            </div>\n        </div>\n    </div>\n</div>\n\n");
#nullable restore
#line 127 "C:\build\EnlaceComercialPro\Views\Crm\Pipeline\Admin.cshtml"
Write(Html.AntiForgeryToken());

#line default
#line hidden
#nullable disable
            WriteLiteral(@"

<script>
    function getCsrf() { var t = document.querySelector('input[name=""__RequestVerificationToken""]'); return t ? t.value : ''; }
    function esc(s) { return (s == null ? '' : String(s)).replace(/[&<>""']/g, c => ({'&':'&amp;','<':'&lt;','>':'&gt;','""':'&quot;',""'"":'&#39;'})[c]); }

    // ─── Routing ──────────────────────────────────────────
    async function cargarRouting() {
        const cont = document.getElementById('routingLista');
        cont.innerHTML = '<div class=""text-center text-muted py-4""><i class=""bi bi-hourglass-split""></i> Cargando...</div>';
        try {
            const r = await fetch('/Crm/Pipeline/api/routing/reglas');
            const d = await r.json();
            if (!d.ok) throw new Error('error');
            if (!d.reglas || d.reglas.length === 0) {
                cont.innerHTML = '<div class=""text-center text-muted py-4"">Sin reglas. La asignación de leads se queda en blanco si no defines ninguna.</div>';
                return;
            }
            cont.innerHTML = d.reg");
            WriteLiteral(@"las.map(r => `
                <div class=""rule-card ${r.activa?'':'inactiva'}"">
                    <div class=""d-flex justify-content-between align-items-start"">
                        <div class=""flex-grow-1"">
                            <div class=""d-flex align-items-center mb-1"">
                                <span class=""badge bg-light text-dark me-2"">#${r.orden}</span>
                                <span class=""tipo-tag me-2"">${esc(r.tipoAsignacion)}</span>
                                ${r.activa ? '' : '<span class=""badge bg-secondary me-2"">INACTIVA</span>'}
                                <strong>${esc(r.nombre)}</strong>
                            </div>
                            <div class=""small text-muted"">
                                ${r.origen ? '<span class=""me-2""><i class=""bi bi-rss""></i> Origen: <code>'+esc(r.origen)+'</code></span>' : ''}
                                ${r.estado ? '<span class=""me-2""><i class=""bi bi-geo-alt""></i> Estado: <code>'+esc(r.estado)+'</code></span>' : ");
            WriteLiteral(@"''}
                                ${r.scoreMin != null ? '<span class=""me-2""><i class=""bi bi-graph-up""></i> Score≥'+r.scoreMin+'</span>' : ''}
                                ${r.usuarioFijo ? '<span class=""me-2""><i class=""bi bi-person""></i> Asigna a: <code>'+esc(r.usuarioFijo)+'</code></span>' : ''}
                                ${r.idTerritorio ? '<span class=""me-2""><i class=""bi bi-map""></i> Territorio #'+r.idTerritorio+'</span>' : ''}
                            </div>
                        </div>
                        <div>
                            <button class=""btn btn-sm btn-outline-secondary"" data-regla=""${esc(JSON.stringify(r))}"" onclick=""editarRegla(JSON.parse(this.dataset.regla))""><i class=""bi bi-pencil""></i></button>
                            <button class=""btn btn-sm btn-outline-danger"" onclick=""eliminarRegla(${r.idRegla})""><i class=""bi bi-trash""></i></button>
                        </div>
                    </div>
                </div>`).join('');
        } catch (e) { cont.innerHTML = '<div class=""text-center text-danger py-4""");
            WriteLiteral(">Error al cargar.</div>'; }\n    }\n\n    function nuevaRegla() {\n        document.getElementById(\'reglaTitulo\').textContent = \'Nueva regla de routing\';\n        [\'rId\',\'rNombre\',\'rUsuarioFijo\',\'rIdTerritorio\',\'rScoreMin\',\'rOrigen\',\'rEstado\'].forEach(id => document.getElementById(id).value = \'\');\n        document.getElementById(\'rId\').value = \'0\';\n        document.getElementById(\'rOrden\').value = \'100\';\n        document.getElementById(\'rTipo\').value = \'ROUND_ROBIN\';\n        document.getElementById(\'rActiva\').checked = true;\n        document.getElementById(\'rError\').classList.add(\'d-none\');\n        new bootstrap.Modal(document.getElementById(\'modalRegla\')).show();\n    }\n\n    function editarRegla(r) {\n        document.getElementById(\'reglaTitulo\').textContent = \'Editar: \' + r.nombre;\n        document.getElementById(\'rId\').value = r.idRegla;\n        document.getElementById(\'rNombre\').value = r.nombre || \'\';\n        document.getElementById(\'rOrden\').value = r.orden || 100;\n        document.getElementById(\'rTipo\').val");
            WriteLiteral(@"ue = r.tipoAsignacion || 'ROUND_ROBIN';
        document.getElementById('rUsuarioFijo').value = r.usuarioFijo || '';
        document.getElementById('rIdTerritorio').value = r.idTerritorio || '';
        document.getElementById('rScoreMin').value = r.scoreMin != null ? r.scoreMin : '';
        document.getElementById('rOrigen').value = r.origen || '';
        document.getElementById('rEstado').value = r.estado || '';
        document.getElementById('rActiva').checked = !!r.activa;
        document.getElementById('rError').classList.add('d-none');
        new bootstrap.Modal(document.getElementById('modalRegla')).show();
    }

    async function guardarRegla() {
        const err = document.getElementById('rError');
        err.classList.add('d-none');
        const body = {
            idRegla: parseInt(document.getElementById('rId').value, 10) || 0,
            nombre: document.getElementById('rNombre').value.trim(),
            orden: parseInt(document.getElementById('rOrden').value, 10) || 100,
          ");
            WriteLiteral(@"  tipoAsignacion: document.getElementById('rTipo').value,
            usuarioFijo: document.getElementById('rUsuarioFijo').value || null,
            idTerritorio: parseInt(document.getElementById('rIdTerritorio').value, 10) || null,
            scoreMin: parseInt(document.getElementById('rScoreMin').value, 10),
            origen: document.getElementById('rOrigen').value || null,
            estado: document.getElementById('rEstado').value || null,
            activa: document.getElementById('rActiva').checked
        };
        if (isNaN(body.scoreMin)) body.scoreMin = null;
        if (!body.nombre) { err.textContent = 'Nombre requerido.'; err.classList.remove('d-none'); return; }

        try {
            const r = await fetch('/Crm/Pipeline/api/routing/reglas/guardar', {
                method: 'POST',
                headers: { 'Content-Type':'application/json', 'RequestVerificationToken': getCsrf() },
                body: JSON.stringify(body)
            });
            const d = await r.json();
    ");
            WriteLiteral(@"        if (!d.ok) { err.textContent = d.error || 'Error al guardar.'; err.classList.remove('d-none'); return; }
            bootstrap.Modal.getInstance(document.getElementById('modalRegla')).hide();
            cargarRouting();
        } catch (e) { err.textContent = e.message; err.classList.remove('d-none'); }
    }

    async function eliminarRegla(id) {
        if (!confirm('¿Eliminar esta regla?')) return;
        await fetch(`/Crm/Pipeline/api/routing/reglas/${id}/eliminar`, {
            method: 'POST',
            headers: { 'RequestVerificationToken': getCsrf() }
        });
        cargarRouting();
    }

    // ─── Forecast probabilities ──────────────────────────
    async function cargarForecast() {
        const cont = document.getElementById('forecastLista');
        cont.innerHTML = '<div class=""text-center text-muted py-4""><i class=""bi bi-hourglass-split""></i> Cargando...</div>';
        try {
            const r = await fetch('/Crm/Pipeline/api/forecast/probabilidades');
            const d ");
            WriteLiteral(@"= await r.json();
            if (!d.ok) throw new Error('error');
            // d.probs es un objeto {ETAPA: probabilidad}
            const entries = Object.entries(d.probs || {});
            if (entries.length === 0) { cont.innerHTML = '<div class=""text-center text-muted py-4"">Sin etapas configuradas.</div>'; return; }
            cont.innerHTML = entries.map(([etapa, prob]) => `
                <div class=""prob-fila"">
                    <span class=""prob-etapa"">${esc(etapa)}</span>
                    <div class=""prob-bar-wrap""><div class=""prob-bar"" style=""width:${prob}%""></div></div>
                    <input class=""form-control form-control-sm prob-input"" type=""number"" min=""0"" max=""100"" value=""${prob}"" data-etapa=""${esc(etapa)}"">
                    <span class=""small text-muted"">%</span>
                    <button class=""btn btn-sm btn-primary"" onclick=""guardarProb(this.parentElement.querySelector('.prob-input').dataset.etapa, this)"">Guardar</button>
                </div>`).join('');
        } catch (e) { cont.innerHTML = '<div class=""text-c");
            WriteLiteral(@"enter text-danger py-4"">Error al cargar.</div>'; }
    }

    async function guardarProb(etapa, btn) {
        const input = btn.parentElement.querySelector('.prob-input');
        const prob = parseInt(input.value, 10);
        if (isNaN(prob) || prob < 0 || prob > 100) { alert('Probabilidad debe ser 0..100.'); return; }
        try {
            const r = await fetch('/Crm/Pipeline/api/forecast/probabilidades/guardar', {
                method: 'POST',
                headers: { 'Content-Type':'application/json', 'RequestVerificationToken': getCsrf() },
                body: JSON.stringify({ etapa, probabilidad: prob })
            });
            const d = await r.json();
            if (d.ok) cargarForecast();
            else alert('Error al guardar.');
        } catch (e) { alert('Error: ' + e.message); }
    }

    document.addEventListener('DOMContentLoaded', cargarRouting);
</script>
");
        }
        #pragma warning restore 1998
    }
}
#pragma warning restore 1591
