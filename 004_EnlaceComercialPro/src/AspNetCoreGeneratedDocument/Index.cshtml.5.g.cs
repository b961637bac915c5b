#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_Crm_Pipeline_Index), @"mvc.1.0.view", @"/Views/Crm/Pipeline/Index.cshtml")]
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
    #nullable restore
    #line 1 "/var/www/cotizador.example/Views/_ViewImports.cshtml"
    using EnlaceComercialPro;

    #line default
    #line hidden
    #nullable disable
    #nullable restore
    #line 1 "/var/www/cotizador.example/Views/_ViewImports.cshtml"
    using EnlaceComercialPro.Models;

    #line default
    #line hidden
    #nullable disable
    #nullable restore
    #line 1 "/var/www/cotizador.example/Views/_ViewImports.cshtml"
    using EnlaceComercialPro.Modulos.Crm.Modelos;

    #line default
    #line hidden
    #nullable disable
    #nullable restore
    #line 2 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"

    #line default
    #line hidden
    #nullable disable
    #nullable restore
    #line 3 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
    using EnlaceComercialPro.Models;

    #line default
    #line hidden
    #nullable disable
    #nullable restore
    #line 4 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
    using EnlaceComercialPro.Modulos.Crm.Modelos;

    #line default
    #line hidden
    #nullable disable
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Crm/Pipeline/Index.cshtml")]
    #nullable restore
    internal sealed class Views_Crm_Pipeline_Index : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<
#nullable restore
dynamic
#line default
#line hidden
#nullable disable
    >
    {
        #pragma warning disable 1998
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line 1 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
  
    Layout = "~/Views/Shared/_Layout.cshtml";
    var kpis = ViewBag.Kpis as EnlaceComercialPro.Modulos.Crm.Modelos.PipelineKpis ?? new PipelineKpis();

#line default
#line hidden
#nullable disable

WriteLiteral("\n");


WriteLiteral(@"
<div class=""container-fluid py-4"">
    <div class=""d-flex align-items-center justify-content-between mb-3"">
        <div>
            <h3 class=""mb-1""><i class=""bi bi-kanban text-primary me-2""></i>Pipeline de Ventas</h3>
            <div class=""text-muted small"">Prospectos por etapa · BD EnlaceCRM</div>
        </div>
        <div class=""d-flex gap-2"">
            <a href=""/Crm/Pipeline/admin"" class=""btn btn-outline-secondary"" title=""Reglas de routing y forecast"">
                <i class=""bi bi-gear""></i>
            </a>
            <a href=""/Crm/Automatizaciones"" class=""btn btn-outline-warning"" title=""Automatizaciones"">
                <i class=""bi bi-lightning-charge""></i>
            </a>
            <button id=""btnNuevoProspecto"" class=""btn btn-primary"">
                <i class=""bi bi-plus-lg me-1""></i>Nuevo prospecto
            </button>
        </div>
    </div>

    <div class=""row g-2 mb-3"">
        <div class=""col-md-3 col-6"">
            <div class=""card border-0 shadow-sm""><div class=""card-bod");
WriteLiteral("y py-2\">\n                <div class=\"text-muted small\">Total prospectos</div>\n                <div class=\"h4 mb-0\">");
#nullable restore
#line 30 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
                               Write(kpis.Total);

#line default
#line hidden
#nullable disable
WriteLiteral("</div>\n            </div></div>\n        </div>\n        <div class=\"col-md-3 col-6\">\n            <div class=\"card border-0 shadow-sm\"><div class=\"card-body py-2\">\n                <div class=\"text-muted small\">Pipeline activo</div>\n                <div class=\"h4 mb-0\">");
#nullable restore
#line 35 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
                               Write(Money(kpis.ValorTotal));

#line default
#line hidden
#nullable disable
WriteLiteral("</div>\n            </div></div>\n        </div>\n        <div class=\"col-md-3 col-6\">\n            <div class=\"card border-0 shadow-sm\"><div class=\"card-body py-2\">\n                <div class=\"text-muted small\">Ganados</div>\n                <div class=\"h4 mb-0 text-success\">");
#nullable restore
#line 40 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
                                           Write(kpis.Ganados);

#line default
#line hidden
#nullable disable
WriteLiteral("</div>\n            </div></div>\n        </div>\n        <div class=\"col-md-3 col-6\">\n            <div class=\"card border-0 shadow-sm\"><div class=\"card-body py-2\">\n                <div class=\"text-muted small\">Valor ganado</div>\n                <div class=\"h4 mb-0 text-success\">");
#nullable restore
#line 45 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
                                           Write(Money(kpis.ValorGanado));

#line default
#line hidden
#nullable disable
WriteLiteral(@"</div>
            </div></div>
        </div>
    </div>

    <div class=""card border-0 shadow-sm mb-3"">
        <div class=""card-body py-2"">
            <div class=""row g-2 align-items-end"">
                <div class=""col-md-3"">
                    <label class=""form-label small mb-1"">Buscar</label>
                    <input type=""text"" id=""fTexto"" class=""form-control form-control-sm"" placeholder=""Nombre, empresa, correo..."">
                </div>
                <div class=""col-md-3"">
                    <label class=""form-label small mb-1"">Etapa</label>
                    <select id=""fEstatus"" class=""form-select form-select-sm"">
                        <option");
BeginWriteAttribute("value", " value=\"", 3003, "\"", 3011, 0);
EndWriteAttribute();
WriteLiteral(@">Todas</option>
                        <option value=""NUEVO"">Nuevo</option>
                        <option value=""EN_CONTACTO"">En contacto</option>
                        <option value=""CALIFICADO"">Calificado</option>
                        <option value=""PROPUESTA"">Propuesta</option>
                        <option value=""EN_NEGOCIACION"">En negociación</option>
                        <option value=""GANADO"">Ganado</option>
                        <option value=""PERDIDO"">Perdido</option>
                    </select>
                </div>
                <div class=""col-md-3"">
                    <label class=""form-label small mb-1"">Agente asignado</label>
                    <select id=""fAgente"" class=""form-select form-select-sm"">
                        <option");
BeginWriteAttribute("value", " value=\"", 3790, "\"", 3798, 0);
EndWriteAttribute();
WriteLiteral(@">Todos los agentes</option>
                    </select>
                </div>
                <div class=""col-md-2"">
                    <button id=""btnRefrescar"" class=""btn btn-sm btn-outline-secondary w-100"">
                        <i class=""bi bi-arrow-clockwise""></i> Refrescar
                    </button>
                </div>
            </div>
        </div>
    </div>

    <div id=""kanbanBoard"" class=""row g-2 flex-nowrap"" style=""overflow-x:auto"">
");
#nullable restore
#line 88 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
         foreach (var col in new[] {
            (Etapa: "NUEVO",        Label: "Nuevo",         Color: "secondary", Prob: 10),
            (Etapa: "EN_CONTACTO",  Label: "En contacto",   Color: "info",      Prob: 25),
            (Etapa: "CALIFICADO",   Label: "Calificado",    Color: "primary",   Prob: 40),
            (Etapa: "PROPUESTA",    Label: "Propuesta",     Color: "warning",   Prob: 60),
            (Etapa: "EN_NEGOCIACION", Label: "En negociación", Color: "warning", Prob: 75),
            (Etapa: "GANADO",       Label: "Ganado",        Color: "success",   Prob: 100),
            (Etapa: "PERDIDO",      Label: "Perdido",       Color: "dark",      Prob: 0)
        })
        {

#line default
#line hidden
#nullable disable
WriteLiteral("            <div class=\"col\">\n                <div class=\"card border-0 shadow-sm h-100\">\n                    <div");
BeginWriteAttribute("class", " class=\"", 4794, "\"", 4882, 8);
WriteAttributeValue("", 4802, "card-header", 4802, 11, true);
WriteAttributeValue(" ", 4813, "bg-", 4814, 4, true);
#nullable restore
#line 96 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
WriteAttributeValue("", 4817, col.Color, 4817, 12, false);

#line default
#line hidden
#nullable disable
WriteAttributeValue(" ", 4829, "bg-opacity-10", 4830, 14, true);
WriteAttributeValue(" ", 4843, "border-bottom", 4844, 14, true);
WriteAttributeValue(" ", 4857, "border-", 4858, 8, true);
#nullable restore
#line 96 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
WriteAttributeValue("", 4865, col.Color, 4865, 12, false);

#line default
#line hidden
#nullable disable
WriteAttributeValue(" ", 4877, "py-2", 4878, 5, true);
EndWriteAttribute();
WriteLiteral(">\n                        <div class=\"d-flex justify-content-between align-items-center\">\n                            <strong>");
#nullable restore
#line 98 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
                               Write(col.Label);

#line default
#line hidden
#nullable disable
WriteLiteral("</strong>\n                            <span");
BeginWriteAttribute("class", " class=\"", 5064, "\"", 5103, 4);
WriteAttributeValue("", 5072, "badge", 5072, 5, true);
WriteAttributeValue(" ", 5077, "bg-", 5078, 4, true);
#nullable restore
#line 99 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
WriteAttributeValue("", 5081, col.Color, 5081, 12, false);

#line default
#line hidden
#nullable disable
WriteAttributeValue(" ", 5093, "col-count", 5094, 10, true);
EndWriteAttribute();
WriteLiteral(" data-etapa=\"");
#nullable restore
#line 99 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
                                                                                                    Write(col.Etapa);

#line default
#line hidden
#nullable disable
WriteLiteral("\">0</span>\n                        </div>\n                        <div class=\"small text-muted mt-1\">\n                            <span class=\"col-forecast\" data-etapa=\"");
#nullable restore
#line 102 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
                                                              Write(col.Etapa);

#line default
#line hidden
#nullable disable
WriteLiteral("\">$0</span>\n                            <span class=\"text-muted\">· ");
#nullable restore
#line 103 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
                                                 Write(col.Prob);

#line default
#line hidden
#nullable disable
WriteLiteral("%</span>\n                        </div>\n                    </div>\n                    <div class=\"card-body p-2 col-body kanban-col-body\" data-etapa=\"");
#nullable restore
#line 106 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
                                                                            Write(col.Etapa);

#line default
#line hidden
#nullable disable
WriteLiteral("\" data-prob=\"");
#nullable restore
#line 106 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
                                                                                                 Write(col.Prob);

#line default
#line hidden
#nullable disable
WriteLiteral("\" style=\"min-height:300px; max-height:65vh; overflow-y:auto;\">\n                        <div class=\"text-center text-muted small py-3\">Cargando...</div>\n                    </div>\n                </div>\n            </div>\n");
#nullable restore
#line 110 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
        }

#line default
#line hidden
#nullable disable
WriteLiteral(@"    </div>

    <div class=""card border-0 shadow-sm mt-3"">
        <div class=""card-body py-2"">
            <div class=""d-flex justify-content-between align-items-center"">
                <div>
                    <strong>Forecast ponderado:</strong>
                    <span class=""text-success fw-bold ms-2"" id=""lblForecastTotal"">$0</span>
                    <small class=""text-muted ms-2"">(suma de valor × probabilidad)</small>
                </div>
                <button id=""btnImportCSV"" class=""btn btn-sm btn-outline-primary"" type=""button"">
                    <i class=""bi bi-upload me-1""></i>Importar CSV
                </button>
            </div>
        </div>
    </div>
</div>

<!-- Modal Import CSV -->
<div class=""modal fade"" id=""modalImportCSV"" tabindex=""-1"">
    <div class=""modal-dialog modal-lg"">
        <div class=""modal-content"">
            <div class=""modal-header"">
                <h5 class=""modal-title""><i class=""bi bi-upload me-2""></i>Importar prospectos desde CSV</h5>
                <bu");
WriteLiteral(@"tton type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button>
            </div>
            <div class=""modal-body"">
                <p class=""small text-muted"">
                    Sube un archivo CSV con encabezados <code>Nombre, Empresa, Correo, Telefono, RFC, Origen, ValorEstimado</code> (separados por coma, primera fila = headers).
                </p>
                <input type=""file"" id=""csvFile"" accept="".csv"" class=""form-control mb-3"">
                <div id=""csvPreview"" style=""display:none"">
                    <h6>Vista previa (<span id=""csvCount"">0</span> filas)</h6>
                    <div class=""table-responsive"" style=""max-height:240px"">
                        <table class=""table table-sm table-bordered"">
                            <thead class=""table-light""><tr id=""csvHead""></tr></thead>
                            <tbody id=""csvBody""></tbody>
                        </table>
                    </div>
                </div>
                <div class=""alert alert-danger d-none m");
WriteLiteral(@"t-2"" id=""csvError""></div>
                <div class=""alert alert-success d-none mt-2"" id=""csvOk""></div>
            </div>
            <div class=""modal-footer"">
                <button type=""button"" class=""btn btn-secondary btn-sm"" data-bs-dismiss=""modal"">Cancelar</button>
                <button id=""btnImportarCSV"" type=""button"" class=""btn btn-primary btn-sm"" disabled>Importar</button>
            </div>
        </div>
    </div>
</div>

<!-- Modal Nuevo/Editar Prospecto -->
<div class=""modal fade"" id=""modalProspecto"" tabindex=""-1"">
    <div class=""modal-dialog"">
        <div class=""modal-content"">
            <div class=""modal-header"">
                <h5 class=""modal-title"">Prospecto</h5>
                <button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button>
            </div>
            <div class=""modal-body"">
                <input type=""hidden"" id=""pIdProspecto"">
                <div class=""mb-2""><label class=""form-label small"">Nombre *</label><input type=""text"" id=""pNombre"" class");
WriteLiteral(@"=""form-control form-control-sm"" required></div>
                <div class=""row g-2 mb-2"">
                    <div class=""col-md-6""><label class=""form-label small"">Empresa</label><input type=""text"" id=""pEmpresa"" class=""form-control form-control-sm""></div>
                    <div class=""col-md-6""><label class=""form-label small"">RFC</label><input type=""text"" id=""pRFC"" class=""form-control form-control-sm""></div>
                </div>
                <div class=""row g-2 mb-2"">
                    <div class=""col-md-6""><label class=""form-label small"">Correo</label><input type=""email"" id=""pCorreo"" class=""form-control form-control-sm""></div>
                    <div class=""col-md-6""><label class=""form-label small"">Teléfono</label><input type=""text"" id=""pTelefono"" class=""form-control form-control-sm""></div>
                </div>
                <div class=""row g-2 mb-2"">
                    <div class=""col-md-6""><label class=""form-label small"">Ciudad</label><input type=""text"" id=""pCiudad"" class=""form");
WriteLiteral(@"-control form-control-sm""></div>
                    <div class=""col-md-6""><label class=""form-label small"">Origen</label><input type=""text"" id=""pOrigen"" class=""form-control form-control-sm"" placeholder=""Web, referido, llamada...""></div>
                </div>
                <div class=""row g-2 mb-2"">
                    <div class=""col-md-6""><label class=""form-label small"">Valor estimado</label><input type=""number"" id=""pValor"" class=""form-control form-control-sm"" step=""0.01"" min=""0""></div>
                    <div class=""col-md-6""><label class=""form-label small"">Asignado a</label><input type=""text"" id=""pAsignado"" class=""form-control form-control-sm""></div>
                </div>
                <div class=""alert alert-danger d-none"" id=""pError""></div>
            </div>
            <div class=""modal-footer"">
                <button type=""button"" class=""btn btn-secondary btn-sm"" data-bs-dismiss=""modal"">Cancelar</button>
                <button type=""button"" id=""btnGuardarProspecto"" class=""btn btn-primary btn-sm"">Guardar</");
WriteLiteral("button>\n            </div>\n        </div>\n    </div>\n</div>\n\n");
#nullable restore
#line 223 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
Write(Html.AntiForgeryToken());

#line default
#line hidden
#nullable disable
WriteLiteral(@"
<script src=""https://cdn.jsdelivr.net/npm/sortablejs@1.15.0/Sortable.min.js""></script>
<script>
document.addEventListener('DOMContentLoaded', function () {
    var token = document.querySelector('input[name=""__RequestVerificationToken""]').value;
    var modalP = new bootstrap.Modal(document.getElementById('modalProspecto'));
    var modalCSV = new bootstrap.Modal(document.getElementById('modalImportCSV'));
    function esc(s) { return (s == null ? '' : String(s)).replace(/[&<>\""']/g, c => ({'&':'&amp;','<':'&lt;','>':'&gt;','""':'&quot;',""'"":'&#39;'})[c]); }
    function fmtDinero(n) { if (n == null) return ''; return new Intl.NumberFormat('es-MX', {style:'currency',currency:'MXN',maximumFractionDigits:0}).format(n); }
    function fmtCorto(n) { if (!n) return '$0'; return new Intl.NumberFormat('es-MX', {style:'currency',currency:'MXN',maximumFractionDigits:0, notation:'compact'}).format(n); }

    var sortables = []; // instancias SortableJS

    function diasDesde(fecha) {
        if (!fecha) return null;
 ");
WriteLiteral(@"       var d = new Date(fecha); d.setHours(0,0,0,0);
        var hoy = new Date(); hoy.setHours(0,0,0,0);
        return Math.floor((hoy - d) / (1000*60*60*24));
    }
    function semaforoContacto(fecha) {
        var d = diasDesde(fecha);
        if (d == null) return { txt:'Sin contacto', color:'#94a3b8' };
        if (d < 0) return { txt:'En '+Math.abs(d)+'d', color:'#0ea5e9' };  // futuro
        if (d === 0) return { txt:'Hoy', color:'#16a34a' };
        if (d <= 7) return { txt:'Hace '+d+'d', color:'#16a34a' };
        if (d <= 30) return { txt:'Hace '+d+'d', color:'#f59e0b' };
        return { txt:'Hace '+d+'d', color:'#dc2626' };
    }

    async function cargar() {
        var estatus = document.getElementById('fEstatus').value;
        var texto = document.getElementById('fTexto').value;
        var agente = document.getElementById('fAgente').value;
        document.querySelectorAll('.col-body').forEach(b => b.innerHTML = '<div class=""text-center text-muted small py-3"">Cargando...</div>');
        ");
WriteLiteral(@"try {
            var r = await fetch('/Crm/Pipeline/api/listar?estatus=' + encodeURIComponent(estatus) + '&texto=' + encodeURIComponent(texto));
            var d = await r.json();
            if (!d.ok) throw new Error('Error');

            // Poblar dropdown de agentes (autopoblado de los AsignadoA únicos)
            var selA = document.getElementById('fAgente');
            var agentesUnicos = [...new Set(d.rows.map(r => r.asignadoA).filter(s => s))].sort();
            var seleccionado = selA.value;
            selA.innerHTML = '<option value="""">Todos los agentes</option>'
                + agentesUnicos.map(a => `<option value=""${esc(a)}""${a === seleccionado ? ' selected' : ''}>${esc(a)}</option>`).join('');

            // Aplicar filtro de agente en cliente (no requiere endpoint nuevo)
            var rows = agente ? d.rows.filter(r => r.asignadoA === agente) : d.rows;

            var counts = {}, valores = {};
            document.querySelectorAll('.col-body').forEach(b => { b.innerHTML = ''; coun");
WriteLiteral(@"ts[b.dataset.etapa] = 0; valores[b.dataset.etapa] = 0; });
            rows.forEach(p => {
                var body = document.querySelector('.col-body[data-etapa=""' + (p.estatus || 'NUEVO') + '""]');
                if (!body) return;
                counts[p.estatus] = (counts[p.estatus] || 0) + 1;
                valores[p.estatus] = (valores[p.estatus] || 0) + (parseFloat(p.valorEstimado) || 0);
                var card = document.createElement('div');
                card.className = 'card card-prospecto mb-2 border kanban-card';
                card.style.cursor = 'grab';
                card.dataset.id = p.idProspecto;
                var sem = semaforoContacto(p.ultimoContacto);
                card.innerHTML = `
                    <div class=""card-body p-2"">
                        <div class=""fw-semibold small"">${esc(p.nombre)}</div>
                        <div class=""text-muted small"">${esc(p.empresa || '—')}</div>
                        ${p.valorEstimado ? '<div class=""text-success small mt-1""><");
WriteLiteral(@"i class=""bi bi-currency-dollar""></i> ' + fmtDinero(p.valorEstimado) + '</div>' : ''}
                        <div class=""small mt-1"" title=""Último contacto"" style=""color:${sem.color}"">
                            <i class=""bi bi-clock-history""></i> ${sem.txt}
                        </div>
                        <div class=""d-flex justify-content-between mt-1"">
                            <span class=""badge bg-light text-dark border small"">${esc(p.asignadoA || 'sin asignar')}</span>
                            <button class=""btn btn-sm btn-link p-0 btn-edit"" data-id=""${p.idProspecto}"" title=""Editar""><i class=""bi bi-pencil""></i></button>
                        </div>
                    </div>`;
                body.appendChild(card);
            });

            // Forecast ponderado: suma de (valor × probabilidad por etapa).
            var forecastTotal = 0;
            document.querySelectorAll('.col-body').forEach(b => {
                var etapa = b.dataset.etapa;
                var prob = parseFloat(");
WriteLiteral(@"b.dataset.prob) || 0;
                var valor = valores[etapa] || 0;
                forecastTotal += valor * (prob / 100);
                var lblForecast = document.querySelector('.col-forecast[data-etapa=""' + etapa + '""]');
                if (lblForecast) lblForecast.textContent = fmtCorto(valor);
            });
            document.getElementById('lblForecastTotal').textContent = fmtDinero(forecastTotal);

            document.querySelectorAll('.col-count').forEach(c => c.textContent = counts[c.dataset.etapa] || 0);
            document.querySelectorAll('.btn-edit').forEach(b => b.addEventListener('click', e => { e.stopPropagation(); abrirEdicion(b.dataset.id); }));
            document.querySelectorAll('.col-body').forEach(b => {
                if (!b.innerHTML.trim()) b.innerHTML = '<div class=""text-center text-muted small py-2 placeholder-vacio"">Suelta aquí...</div>';
            });

            // Inicializar/reiniciar SortableJS para drag-drop entre columnas
            sortables.forEach(s => s");
WriteLiteral(@".destroy());
            sortables = [];
            document.querySelectorAll('.kanban-col-body').forEach(col => {
                sortables.push(new Sortable(col, {
                    group: 'kanban-pipeline',
                    animation: 150,
                    ghostClass: 'opacity-50',
                    onAdd: async function (evt) {
                        var card = evt.item;
                        var nuevaEtapa = evt.to.dataset.etapa;
                        var id = card.dataset.id;
                        try {
                            var r = await fetch('/Crm/Pipeline/api/' + id + '/estatus', {
                                method: 'POST',
                                headers: { 'Content-Type': 'application/json', 'RequestVerificationToken': token },
                                body: JSON.stringify({ nuevoEstatus: nuevaEtapa })
                            });
                            var d = await r.json();
                            if (!d.ok) throw new Error(d.error || 'No ");
WriteLiteral(@"se pudo mover');
                            // Recalcular counts + forecast sin recargar todo
                            cargar();
                        } catch (e) {
                            alert('Error al mover: ' + e.message);
                            cargar(); // revertir
                        }
                    }
                }));
            });
        } catch (e) {
            document.querySelectorAll('.col-body').forEach(b => b.innerHTML = '<div class=""text-danger small text-center py-2"">Error</div>');
        }
    }

    function limpiarModal() {
        document.getElementById('pIdProspecto').value = '';
        ['pNombre','pEmpresa','pRFC','pCorreo','pTelefono','pCiudad','pOrigen','pValor','pAsignado'].forEach(id => document.getElementById(id).value = '');
        document.getElementById('pError').classList.add('d-none');
    }

    async function abrirEdicion(id) {
        limpiarModal();
        try {
            var r = await fetch('/Crm/Pipeline/api/' + id);
            va");
WriteLiteral(@"r d = await r.json();
            if (!d.ok) throw new Error();
            var p = d.prospecto;
            document.getElementById('pIdProspecto').value = p.idProspecto;
            document.getElementById('pNombre').value = p.nombre || '';
            document.getElementById('pEmpresa').value = p.empresa || '';
            document.getElementById('pRFC').value = p.rfc || '';
            document.getElementById('pCorreo').value = p.correo || '';
            document.getElementById('pTelefono').value = p.telefono || '';
            document.getElementById('pCiudad').value = p.ciudad || '';
            document.getElementById('pOrigen').value = p.origen || '';
            document.getElementById('pValor').value = p.valorEstimado || '';
            document.getElementById('pAsignado').value = p.asignadoA || '';
            modalP.show();
        } catch { alert('No se pudo cargar el prospecto'); }
    }

    // ─── Dedupe vivo: sugerencias mientras teclea nombre o RFC ───
    var debDedupe;
    var boxDedupe =");
WriteLiteral(@" document.createElement('div');
    boxDedupe.id = 'dedupeSugerencias';
    boxDedupe.className = 'alert alert-warning small d-none';
    boxDedupe.style.marginTop = '4px';
    // Insertar después del input pNombre
    document.getElementById('pNombre').parentElement.appendChild(boxDedupe);

    async function buscarDuplicados() {
        var nombre = document.getElementById('pNombre').value.trim();
        var rfc = document.getElementById('pRFC').value.trim();
        var idActual = document.getElementById('pIdProspecto').value;
        if (nombre.length < 3 && rfc.length < 3) { boxDedupe.classList.add('d-none'); return; }
        var q = encodeURIComponent(rfc || nombre);
        try {
            var r = await fetch('/Crm/Pipeline/api/listar?texto=' + q);
            var d = await r.json();
            if (!d.ok || !d.rows) return;
            var matches = d.rows.filter(p => String(p.idProspecto) !== String(idActual)).slice(0, 5);
            if (matches.length === 0) { boxDedupe.classList.add('d-none');");
WriteLiteral(@" return; }
            boxDedupe.classList.remove('d-none');
            boxDedupe.innerHTML = '<strong><i class=""bi bi-exclamation-triangle""></i> Posibles duplicados:</strong><ul class=""mb-0 mt-1"">' +
                matches.map(m => `<li>${esc(m.nombre)} ${m.empresa ? '— '+esc(m.empresa) : ''} ${m.rfc ? '(' + esc(m.rfc) + ')' : ''} <button type=""button"" class=""btn btn-sm btn-link p-0 ms-1"" onclick=""(function(){ document.getElementById('modalProspecto'); })()"" data-id=""${m.idProspecto}"">[ver]</button></li>`).join('') +
                '</ul>';
        } catch {}
    }
    document.getElementById('pNombre').addEventListener('input', () => { clearTimeout(debDedupe); debDedupe = setTimeout(buscarDuplicados, 400); });
    document.getElementById('pRFC').addEventListener('input', () => { clearTimeout(debDedupe); debDedupe = setTimeout(buscarDuplicados, 400); });

    document.getElementById('btnNuevoProspecto').addEventListener('click', () => { limpiarModal(); boxDedupe.classList.add('d-none'); modalP.show(); });");
WriteLiteral(@"
    document.getElementById('btnRefrescar').addEventListener('click', cargar);
    document.getElementById('fEstatus').addEventListener('change', cargar);
    document.getElementById('fAgente').addEventListener('change', cargar);
    document.getElementById('fTexto').addEventListener('input', cargar);

    document.getElementById('btnGuardarProspecto').addEventListener('click', async function () {
        var err = document.getElementById('pError');
        err.classList.add('d-none');
        var nombre = document.getElementById('pNombre').value.trim();
        if (!nombre) { err.textContent = 'Nombre requerido'; err.classList.remove('d-none'); return; }
        this.disabled = true;
        try {
            var idTxt = document.getElementById('pIdProspecto').value;
            var body = {
                idProspecto: idTxt ? parseInt(idTxt, 10) : null,
                nombre: nombre,
                empresa: document.getElementById('pEmpresa').value.trim() || null,
                rfc: document.getElemen");
WriteLiteral(@"tById('pRFC').value.trim() || null,
                correo: document.getElementById('pCorreo').value.trim() || null,
                telefono: document.getElementById('pTelefono').value.trim() || null,
                ciudad: document.getElementById('pCiudad').value.trim() || null,
                origen: document.getElementById('pOrigen').value.trim() || null,
                valorEstimado: document.getElementById('pValor').value ? parseFloat(document.getElementById('pValor').value) : null,
                asignadoA: document.getElementById('pAsignado').value.trim() || null
            };
            var r = await fetch('/Crm/Pipeline/api/guardar', {
                method: 'POST',
                headers: { 'Content-Type': 'application/json', 'RequestVerificationToken': token },
                body: JSON.stringify(body)
            });
            var d = await r.json();
            if (!d.ok) throw new Error(d.error || 'Error');
            modalP.hide();
            cargar();
        } catch (e) {
      ");
WriteLiteral(@"      err.textContent = e.message;
            err.classList.remove('d-none');
        } finally { this.disabled = false; }
    });

    // ─── Import CSV ────────────────────────────────────────────
    var csvData = null;
    function parseCsv(text) {
        var rows = text.split(/\r?\n/).filter(l => l.trim().length > 0);
        if (rows.length < 2) return null;
        var headers = rows[0].split(',').map(h => h.trim());
        var data = rows.slice(1).map(line => {
            var values = []; var cur = ''; var inQ = false;
            for (var i = 0; i < line.length; i++) {
                var ch = line[i];
                if (ch === '""') inQ = !inQ;
                else if (ch === ',' && !inQ) { values.push(cur); cur = ''; }
                else cur += ch;
            }
            values.push(cur);
            var obj = {};
            headers.forEach((h, idx) => { obj[h] = (values[idx] || '').trim().replace(/^""|""$/g, ''); });
            return obj;
        });
        return { headers, data };
   ");
WriteLiteral(@" }

    document.getElementById('btnImportCSV').addEventListener('click', () => {
        document.getElementById('csvFile').value = '';
        document.getElementById('csvPreview').style.display = 'none';
        document.getElementById('csvError').classList.add('d-none');
        document.getElementById('csvOk').classList.add('d-none');
        document.getElementById('btnImportarCSV').disabled = true;
        csvData = null;
        modalCSV.show();
    });

    document.getElementById('csvFile').addEventListener('change', function () {
        var file = this.files[0]; if (!file) return;
        var reader = new FileReader();
        reader.onload = function (e) {
            try {
                var parsed = parseCsv(e.target.result);
                if (!parsed) { document.getElementById('csvError').textContent = 'CSV vacío o sin headers'; document.getElementById('csvError').classList.remove('d-none'); return; }
                csvData = parsed;
                document.getElementById('csvCount').text");
WriteLiteral(@"Content = parsed.data.length;
                document.getElementById('csvHead').innerHTML = parsed.headers.map(h => '<th>' + esc(h) + '</th>').join('');
                document.getElementById('csvBody').innerHTML = parsed.data.slice(0, 10).map(row => '<tr>' + parsed.headers.map(h => '<td>' + esc(row[h] || '') + '</td>').join('') + '</tr>').join('');
                document.getElementById('csvPreview').style.display = '';
                document.getElementById('btnImportarCSV').disabled = false;
                document.getElementById('csvError').classList.add('d-none');
            } catch (err) {
                document.getElementById('csvError').textContent = 'Error parsing CSV: ' + err.message;
                document.getElementById('csvError').classList.remove('d-none');
            }
        };
        reader.readAsText(file, 'UTF-8');
    });

    document.getElementById('btnImportarCSV').addEventListener('click', async function () {
        if (!csvData) return;
        this.disabled = true;
    ");
WriteLiteral(@"    var errBox = document.getElementById('csvError'); errBox.classList.add('d-none');
        var okBox = document.getElementById('csvOk'); okBox.classList.add('d-none');
        var creados = 0, fallidos = 0;
        for (var i = 0; i < csvData.data.length; i++) {
            var row = csvData.data[i];
            var nombre = row['Nombre'] || row['nombre'] || row['NOMBRE'];
            if (!nombre || nombre.trim() === '') { fallidos++; continue; }
            try {
                var rsp = await fetch('/Crm/Pipeline/api/guardar', {
                    method: 'POST',
                    headers: { 'Content-Type': 'application/json', 'RequestVerificationToken': token },
                    body: JSON.stringify({
                        idProspecto: null,
                        nombre: nombre.trim(),
                        empresa: (row['Empresa'] || row['empresa'] || '').trim() || null,
                        rfc: (row['RFC'] || row['rfc'] || '').trim() || null,
                        correo: (row['Corr");
WriteLiteral(@"eo'] || row['correo'] || row['Email'] || '').trim() || null,
                        telefono: (row['Telefono'] || row['telefono'] || row['Teléfono'] || '').trim() || null,
                        origen: (row['Origen'] || row['origen'] || 'CSV').trim() || 'CSV',
                        valorEstimado: parseFloat(row['ValorEstimado'] || row['valorEstimado'] || row['Valor'] || '0') || null
                    })
                });
                var d = await rsp.json();
                if (d.ok) creados++; else fallidos++;
            } catch { fallidos++; }
        }
        okBox.textContent = '✓ ' + creados + ' creados, ' + fallidos + ' con error.';
        okBox.classList.remove('d-none');
        this.disabled = false;
        cargar();
    });

    cargar();
});
</script>
");
        }
        #pragma warning restore 1998
#nullable restore
#line 4 "/var/www/cotizador.example/Views/Crm/Pipeline/Index.cshtml"
 
    string Money(decimal d) => d.ToString("C0", System.Globalization.CultureInfo.GetCultureInfo("es-MX"));

#line default
#line hidden
#nullable disable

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
