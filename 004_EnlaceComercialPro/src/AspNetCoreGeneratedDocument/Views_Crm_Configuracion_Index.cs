/*
 * Renders the CRM configuration screen. It is a tab strip over five tables: pipeline stages,
 * closing reasons, activity templates, policy types, and a read-only product/license count. Four
 * edit modals sit below the tables, followed by an inline script that runs them all through JSON
 * endpoints under /Crm/Configuracion/api. ExecuteAsync writes static HTML, then the antiforgery
 * field, then the script. No table data is rendered on the server: each tbody starts with a
 * "Cargando..." row that the script later replaces. Each editable section repeats one cycle: load
 * rows and build the table, fill the modal from those rows on edit, POST JSON on save and reload,
 * and POST to an eliminar URL after a confirm on delete.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_Crm_Configuracion_Index), @"mvc.1.0.view", @"/Views/Crm/Configuracion/Index.cshtml")]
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
    /// <summary>
    /// The page derives from RazorPage&lt;dynamic&gt;, so it has no typed model. It reads nothing
    /// from Model or ViewData; the attributes here only tie the class to its view path.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Crm/Configuracion/Index.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_Crm_Configuracion_Index : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #line hidden
        /// <summary>
        /// Properties marked RazorInject are filled from dependency injection before ExecuteAsync
        /// runs. The default! initializer only quiets nullable analysis and provides no real value.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute] public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute] public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute] public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute] public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        /// <summary>
        /// Html supplies AntiForgeryToken, which writes the hidden field that the script reads once
        /// and sends as a header on its POST requests.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute] public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
        #nullable disable
        /// <summary>
        /// Produces the page body in one straight pass: it sets the layout, writes the HTML
        /// literals in order, writes the token field, then writes the script. The chosen layout
        /// wraps this output.
        /// </summary>
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            // The script calls bootstrap.Modal and relies on data-bs-* attributes for tabs and
            // modal dismissal. Bootstrap's JavaScript must therefore be present by
            // DOMContentLoaded, and this view does not include it itself.
            Layout = "~/Views/Shared/_Layout.cshtml";
            // Each tab button's data-bs-target must match a pane id further down. The script also
            // finds the buttons by that same selector to attach its load handlers, so renaming a
            // target means changing both places. This literal stops in the middle of an attribute
            // and the next write continues it, because consecutive writes go to the same output in
            // sequence.
            WriteLiteral(@"
<div class=""container-fluid py-4"" style=""max-width:1200px"">
    <div class=""mb-3"">
        <h3 class=""mb-1""><i class=""bi bi-sliders text-primary me-2""></i>Configuración CRM</h3>
        <p class=""text-muted mb-0 small"">Etapas del pipeline, motivos de cierre y plantillas de actividad — todo configurable sin redeploy.</p>
    </div>

    <ul class=""nav nav-tabs mb-3"" id=""tabs"">
        <li class=""nav-item""><button class=""nav-link active"" data-bs-toggle=""tab"" data-bs-target=""#tabEtapas"">Etapas</button></li>
        <li class=""nav-item""><button class=""nav-link"" data-bs-toggle=""tab"" data-bs-target=""#tabMotivos"">Motivos de cierre</button></li>
        <li class=""nav-item""><button class=""nav-link"" data-bs-toggle=""tab"" data-bs-target=""#tabPlantillas"">Plantillas de actividad</button></li>
        <li class=""nav-item""><button class=""nav-link"" data-bs-toggle=""tab"" data-bs-target=""#tabTiposPoliza"">Tipos de Póliza</button></li>
        <li class=""nav-item""><button class=""nav-link"" data-bs-toggle=""tab"" data-bs");
            // The stages pane is the only one marked show active, matching the active stages
            // button, so it is visible at load. Its table has seven columns, which is why every
            // placeholder row the script writes into tbodyEtapas uses colspan 7.
            WriteLiteral(@"-target=""#tabProductosLic"">Productos / Licencias</button></li>
    </ul>

    <div class=""tab-content"">
        <!-- ═══ ETAPAS ═══ -->
        <div class=""tab-pane fade show active"" id=""tabEtapas"">
            <div class=""d-flex justify-content-end mb-2"">
                <button id=""btnNuevaEtapa"" class=""btn btn-sm btn-primary""><i class=""bi bi-plus-lg""></i> Nueva etapa</button>
            </div>
            <div class=""card border-0 shadow-sm"">
                <div class=""table-responsive"">
                    <table class=""table table-hover mb-0 align-middle"">
                        <thead class=""table-light""><tr>
                            <th class=""ps-3"">Color</th><th>Nombre</th><th class=""text-center"">Probabilidad</th>
                            <th class=""text-center"">Orden</th><th class=""text-center"">Tipo</th>
                            <th class=""text-center"">Activo</th><th class=""pe-3 text-end"">Acciones</th>
                        </tr></thead>
        ");
            // tbodyEtapas is the element cargarEtapas empties and refills. The reasons pane below
            // has five columns, matched by colspan 5 in its placeholder and empty-state rows.
            WriteLiteral(@"                <tbody id=""tbodyEtapas""><tr><td colspan=""7"" class=""text-center py-3 text-muted"">Cargando...</td></tr></tbody>
                    </table>
                </div>
            </div>
        </div>

        <!-- ═══ MOTIVOS ═══ -->
        <div class=""tab-pane fade"" id=""tabMotivos"">
            <div class=""d-flex justify-content-end mb-2"">
                <button id=""btnNuevoMotivo"" class=""btn btn-sm btn-primary""><i class=""bi bi-plus-lg""></i> Nuevo motivo</button>
            </div>
            <div class=""card border-0 shadow-sm"">
                <div class=""table-responsive"">
                    <table class=""table table-hover mb-0 align-middle"">
                        <thead class=""table-light""><tr>
                            <th class=""ps-3"">Tipo</th><th>Nombre</th><th>Descripción</th>
                            <th class=""text-center"">Activo</th><th class=""pe-3 text-end"">Acciones</th>
                        </tr></thead>
              ");
            // The policy-type table has nine columns, and its header continues into the next
            // chunk. Panes may appear in any order relative to the tab buttons, because Bootstrap
            // matches them by id, not by position.
            WriteLiteral(@"          <tbody id=""tbodyMotivos""><tr><td colspan=""5"" class=""text-center py-3 text-muted"">Cargando...</td></tr></tbody>
                    </table>
                </div>
            </div>
        </div>

        <!-- ═══ TIPOS DE PÓLIZA ═══ -->
        <div class=""tab-pane fade"" id=""tabTiposPoliza"">
            <div class=""d-flex justify-content-end mb-2"">
                <button id=""btnNuevoTipoPol"" class=""btn btn-sm btn-primary""><i class=""bi bi-plus-lg""></i> Nuevo tipo de póliza</button>
            </div>
            <div class=""card border-0 shadow-sm"">
                <div class=""table-responsive"">
                    <table class=""table table-hover mb-0 align-middle"">
                        <thead class=""table-light""><tr>
                            <th class=""ps-3"">Código</th><th>Nombre</th><th>Tipo</th><th>Nivel</th>
                            <th class=""text-end"">Tarifa/mes</th><th class=""text-center"">Horas</th>
          ");
            // The product pane has no add button and its rows get no edit or delete buttons.
            // Midway through this write the text switches to an ordinary string joined with "+",
            // so quotes there are escaped with backslashes rather than doubled. That part also
            // opens the templates pane, whose table has seven columns.
            WriteLiteral(@"                  <th class=""text-center"">Ciclo</th><th class=""text-center"">Activo</th>
                            <th class=""pe-3 text-end"">Acciones</th>
                        </tr></thead>
                        <tbody id=""tbodyTiposPol""><tr><td colspan=""9"" class=""text-center py-3 text-muted"">Cargando...</td></tr></tbody>
                    </table>
                </div>
            </div>
        </div>

        <!-- ═══ PRODUCTOS / LICENCIAS ═══ -->
        <div class=""tab-pane fade"" id=""tabProductosLic"">
            <p class=""small text-muted"">Lista de productos únicos detectados en las licencias registradas. Solo lectura — se genera automáticamente al dar de alta licencias en el módulo correspondiente.</p>
            <div class=""card border-0 shadow-sm"">
                <div class=""table-responsive"">
                    <table class=""table table-hover mb-0 align-middle"">
                        <thead class=""table-light""><tr>
                            <th class=""ps-3"">Producto</th>
                            " +
            "<th class=\"text-end pe-3\">Licencias registradas</th>\n                        </tr></thead>\n                        <tbody id=\"tbodyProductosLic\"><tr><td colspan=\"2\" class=\"text-center py-3 text-muted\">Cargando...</td></tr></tbody>\n                    </table>\n                </div>\n            </div>\n        </div>\n\n        <!-- ═══ PLANTILLAS ACTIVIDAD ═══ -->\n        <div class=\"tab-pane fade\" id=\"tabPlantillas\">\n            <div class=\"d-flex justify-content-end mb-2\">\n                <button id=\"btnNuevaPlantilla\" class=\"btn btn-sm btn-primary\"><i class=\"bi bi-plus-lg\"></i> Nueva plantilla</button>\n            </div>\n            <div class=\"card border-0 shadow-sm\">\n                <div class=\"table-responsive\">\n                    <table class=\"table table-hover mb-0 align-middle\">\n                        <thead class=\"table-light\"><tr>\n                            <th class=\"ps-3\">Nombre</th><th>Tipo</th><th>Asunto sugerido</th>\n                            <th class=\"text-center\">Offset (días)</th><th class=\"text-center\">Duración (min)</th>\n      ");
            // The hidden eId field carries the id of the stage being edited; an empty value means
            // the save creates a new stage with idEtapa 0. The markup defaults (50, 1 and #94a3b8)
            // are the same values limpiarEtapa restores. The min and max attributes only limit the
            // browser spinner, because the save handler sends whatever parseInt returns.
            WriteLiteral(@"                      <th class=""text-center"">Activo</th><th class=""pe-3 text-end"">Acciones</th>
                        </tr></thead>
                        <tbody id=""tbodyPlantillas""><tr><td colspan=""7"" class=""text-center py-3 text-muted"">Cargando...</td></tr></tbody>
                    </table>
                </div>
            </div>
        </div>
    </div>
</div>

<!-- Modal Etapa -->
<div class=""modal fade"" id=""modalEtapa"" tabindex=""-1""><div class=""modal-dialog""><div class=""modal-content"">
    <div class=""modal-header""><h5 class=""modal-title"">Etapa del pipeline</h5><button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button></div>
    <div class=""modal-body"">
        <input type=""hidden"" id=""eId"">
        <div class=""mb-2""><label class=""form-label small"">Nombre *</label><input id=""eNombre"" type=""text"" class=""form-control form-control-sm""></div>
        <div class=""row g-2 mb-2"">
            <div class=""col-md-4""><label class=""form-label small"">Probabilid");
            // eGanada and ePerdida are independent checkboxes, and nothing on the page stops both
            // from being checked. If both are set, the table shows GANADA, because the row
            // template tests esGanada first.
            WriteLiteral(@"ad (0-100)</label><input id=""eProb"" type=""number"" min=""0"" max=""100"" value=""50"" class=""form-control form-control-sm""></div>
            <div class=""col-md-4""><label class=""form-label small"">Orden</label><input id=""eOrden"" type=""number"" min=""1"" value=""1"" class=""form-control form-control-sm""></div>
            <div class=""col-md-4""><label class=""form-label small"">Color</label><input id=""eColor"" type=""color"" value=""#94a3b8"" class=""form-control form-control-sm form-control-color""></div>
        </div>
        <div class=""row g-2 mb-2"">
            <div class=""col-md-6""><div class=""form-check""><input id=""eGanada"" type=""checkbox"" class=""form-check-input""><label class=""form-check-label small"">Es etapa GANADA</label></div></div>
            <div class=""col-md-6""><div class=""form-check""><input id=""ePerdida"" type=""checkbox"" class=""form-check-input""><label class=""form-check-label small"">Es etapa PERDIDA</label></div></div>
        </div>
        <div class=""form-check""><input id=""eActivo"" ty");
            // Every modal has its own alert box that starts hidden with d-none and is shown by
            // removing that class. In the reasons modal, mTipo offers only GANADA and PERDIDA, and
            // the table turns these into green and red badges.
            WriteLiteral(@"pe=""checkbox"" class=""form-check-input"" checked><label class=""form-check-label small"">Activo</label></div>
        <div class=""alert alert-danger d-none mt-2"" id=""eError""></div>
    </div>
    <div class=""modal-footer""><button class=""btn btn-secondary btn-sm"" data-bs-dismiss=""modal"">Cancelar</button><button id=""btnGuardarEtapa"" class=""btn btn-primary btn-sm"">Guardar</button></div>
</div></div></div>

<!-- Modal Motivo -->
<div class=""modal fade"" id=""modalMotivo"" tabindex=""-1""><div class=""modal-dialog""><div class=""modal-content"">
    <div class=""modal-header""><h5 class=""modal-title"">Motivo de cierre</h5><button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button></div>
    <div class=""modal-body"">
        <input type=""hidden"" id=""mId"">
        <div class=""mb-2""><label class=""form-label small"">Tipo *</label><select id=""mTipo"" class=""form-select form-select-sm""><option value=""GANADA"">GANADA</option><option value=""PERDIDA"">PERDIDA</option></select></div>
        <div class=""mb-2""><label class=""form-label small"">Nombre *<");
            // The policy-type modal uses modal-lg because it holds fifteen inputs in a grid.
            WriteLiteral(@"/label><input id=""mNombre"" type=""text"" class=""form-control form-control-sm""></div>
        <div class=""mb-2""><label class=""form-label small"">Descripción</label><textarea id=""mDesc"" rows=""2"" class=""form-control form-control-sm""></textarea></div>
        <div class=""form-check""><input id=""mActivo"" type=""checkbox"" class=""form-check-input"" checked><label class=""form-check-label small"">Activo</label></div>
        <div class=""alert alert-danger d-none mt-2"" id=""mError""></div>
    </div>
    <div class=""modal-footer""><button class=""btn btn-secondary btn-sm"" data-bs-dismiss=""modal"">Cancelar</button><button id=""btnGuardarMotivo"" class=""btn btn-primary btn-sm"">Guardar</button></div>
</div></div></div>

<!-- Modal Tipo de Póliza -->
<div class=""modal fade"" id=""modalTipoPol"" tabindex=""-1""><div class=""modal-dialog modal-lg""><div class=""modal-content"">
    <div class=""modal-header""><h5 class=""modal-title"">Tipo de Póliza (plantilla)</h5><button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button></div>
    <");
            // tpCodigo and tpNombre are the two fields the save handler requires. The tpTipo
            // options have no value attribute, so each option's value is its text, for example
            // "Bolsa de Horas". limpiarTipoPol selects that option, not the first one listed.
            WriteLiteral(@"div class=""modal-body"">
        <input type=""hidden"" id=""tpId"">
        <div class=""row g-2"">
            <div class=""col-md-4""><label class=""form-label small"">Código *</label><input id=""tpCodigo"" type=""text"" class=""form-control form-control-sm"" placeholder=""PLAT_ANUAL""></div>
            <div class=""col-md-8""><label class=""form-label small"">Nombre *</label><input id=""tpNombre"" type=""text"" class=""form-control form-control-sm""></div>
            <div class=""col-md-12""><label class=""form-label small"">Descripción</label><textarea id=""tpDesc"" rows=""2"" class=""form-control form-control-sm""></textarea></div>
            <div class=""col-md-6""><label class=""form-label small"">Tipo Póliza</label><select id=""tpTipo"" class=""form-select form-select-sm"">
                <option>Soporte Ilimitado</option><option>Bolsa de Horas</option><option>Por Evento</option>
            </select></div>
            <div class=""col-md-6""><label class=""form-label small"">Nivel Soporte</lab");
            // The blank option of tpNivel is sent as null through "|| null". An empty tpHoras is
            // sent as null, which the table shows as "ilim." Typing 0 sends 0, because the string
            // "0" is truthy and parseInt turns it into the number 0.
            WriteLiteral(@"el><select id=""tpNivel"" class=""form-select form-select-sm"">
                <option value="""">—</option><option>PLATINO</option><option>GOLD</option><option>SILVER</option><option>BRONCE</option>
            </select></div>
            <div class=""col-md-3""><label class=""form-label small"">Horas incluidas</label><input id=""tpHoras"" type=""number"" class=""form-control form-control-sm"" placeholder=""vacío = ilimitado""></div>
            <div class=""col-md-3""><label class=""form-label small"">Tarifa mensual</label><input id=""tpTarifa"" type=""number"" step=""0.01"" class=""form-control form-control-sm""></div>
            <div class=""col-md-3""><label class=""form-label small"">Tarifa hora extra</label><input id=""tpHoraExtra"" type=""number"" step=""0.01"" class=""form-control form-control-sm""></div>
            <div class=""col-md-3""><label class=""form-label small"">SLA respuesta (h)</label><input id=""tpSla"" type=""number"" class=""form-control form-control-sm""></div>
     ");
            // tpVigencia and tpOrden default to 12 and 100, which are also the save handler's
            // fallbacks. A typed 0 is falsy after parseInt, so 0 in Vigencia is saved as 12 and 0
            // in Orden is saved as 100.
            WriteLiteral(@"       <div class=""col-md-4""><label class=""form-label small"">Cobertura</label><input id=""tpCobertura"" type=""text"" class=""form-control form-control-sm"" placeholder=""24x7, L-V 9-18...""></div>
            <div class=""col-md-4""><label class=""form-label small"">Ciclo facturación</label><select id=""tpCiclo"" class=""form-select form-select-sm"">
                <option>Mensual</option><option>Trimestral</option><option>Anual</option>
            </select></div>
            <div class=""col-md-2""><label class=""form-label small"">Vigencia (meses)</label><input id=""tpVigencia"" type=""number"" value=""12"" class=""form-control form-control-sm""></div>
            <div class=""col-md-2""><label class=""form-label small"">Orden</label><input id=""tpOrden"" type=""number"" value=""100"" class=""form-control form-control-sm""></div>
            <div class=""col-md-3""><label class=""form-label small"">Color</label><input id=""tpColor"" type=""color"" value=""#64748b"" class=""form-control form-control-sm form-control-color""></div>
            <div c");
            // The activity-template modal follows. Its hidden plId field plays the same
            // new-or-edit role as eId, mId and tpId.
            WriteLiteral(@"lass=""col-md-3 d-flex align-items-end""><div class=""form-check""><input id=""tpActivo"" type=""checkbox"" class=""form-check-input"" checked><label class=""form-check-label small"">Activo</label></div></div>
        </div>
        <div class=""alert alert-danger d-none mt-2"" id=""tpError""></div>
    </div>
    <div class=""modal-footer""><button class=""btn btn-secondary btn-sm"" data-bs-dismiss=""modal"">Cancelar</button><button id=""btnGuardarTipoPol"" class=""btn btn-primary btn-sm"">Guardar</button></div>
</div></div></div>

<!-- Modal Plantilla Actividad -->
<div class=""modal fade"" id=""modalPlantilla"" tabindex=""-1""><div class=""modal-dialog""><div class=""modal-content"">
    <div class=""modal-header""><h5 class=""modal-title"">Plantilla de actividad</h5><button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button></div>
    <div class=""modal-body"">
        <input type=""hidden"" id=""plId"">
        <div c");
            // plTipo option values equal their text. If editarPlantilla sets a tipo from the
            // server that matches none of the four options, the browser leaves the select with no
            // selected option, and its value reads as an empty string on save.
            WriteLiteral(@"lass=""mb-2""><label class=""form-label small"">Nombre *</label><input id=""plNombre"" type=""text"" class=""form-control form-control-sm""></div>
        <div class=""row g-2 mb-2"">
            <div class=""col-md-6""><label class=""form-label small"">Tipo</label><select id=""plTipo"" class=""form-select form-select-sm""><option>Llamada</option><option>Email</option><option>Reunion</option><option>Visita</option></select></div>
            <div class=""col-md-3""><label class=""form-label small"">Offset (días)</label><input id=""plOffset"" type=""number"" min=""0"" value=""1"" class=""form-control form-control-sm""></div>
            <div class=""col-md-3""><label class=""form-label small"">Duración (min)</label><input id=""plDur"" type=""number"" min=""0"" value=""30"" class=""form-control form-control-sm""></div>
        </div>
        <div class=""mb-2""><label class=""form-label small"">Asunto sugerido</label><input id=""plAsunto"" type=""text"" class=""form-control form-control-sm""></div>
        <div class=""mb-2""><label class=""form-label small"">Notas sug");
            // The four modal blocks end here. The token field and the script come next, outside
            // every pane and modal.
            WriteLiteral(@"eridas</label><textarea id=""plNotas"" rows=""3"" class=""form-control form-control-sm""></textarea></div>
        <div class=""form-check""><input id=""plActivo"" type=""checkbox"" class=""form-check-input"" checked><label class=""form-check-label small"">Activo</label></div>
        <div class=""alert alert-danger d-none mt-2"" id=""plError""></div>
    </div>
    <div class=""modal-footer""><button class=""btn btn-secondary btn-sm"" data-bs-dismiss=""modal"">Cancelar</button><button id=""btnGuardarPlantilla"" class=""btn btn-primary btn-sm"">Guardar</button></div>
</div></div></div>

");
            // Writes the hidden __RequestVerificationToken input. The script's first statement
            // reads its value; without this field that lookup returns null and .value throws,
            // which stops the whole DOMContentLoaded handler, so no modal is built and no table
            // loads. The script creates each Bootstrap Modal instance once and reuses it for every
            // show and hide.
            Write(Html.AntiForgeryToken());
            // Inside these verbatim literals a doubled quote writes a single quote character, so
            // `""` in the script reaches the browser as `"`. Keep that doubling when editing the
            // script, or the C# string ends early. The token is read once at load and sent as the
            // RequestVerificationToken header on every POST. esc maps each of & < > " ' in a
            // single pass, so nothing is escaped twice: a<b & "c" becomes a&lt;b &amp;
            // &quot;c&quot;, and null or undefined becomes an empty string.
            WriteLiteral(@"
<script>
document.addEventListener('DOMContentLoaded', function () {
    var token = document.querySelector('input[name=""__RequestVerificationToken""]').value;
    var modalE = new bootstrap.Modal(document.getElementById('modalEtapa'));
    var modalM = new bootstrap.Modal(document.getElementById('modalMotivo'));
    var modalPl = new bootstrap.Modal(document.getElementById('modalPlantilla'));
    function esc(s) { return (s == null ? '' : String(s)).replace(/[&<>""']/g, c => ({'&':'&amp;','<':'&lt;','>':'&gt;','""':'&quot;',""'"":'&#39;'})[c]); }
    function chk(b) { return b ? '<i class=""bi bi-check-circle-fill text-success""></i>' : '<i class=""bi bi-x-circle text-muted""></i>'; }

    // ─── Etapas ───
    async function cargarEtapas() {
        var tbody = document.getElementById('tbodyEtapas');
        tbody.innerHTML = '<tr><td colspan=""7"" class=""text-center py-3 text-muted"">Cargando...</td></tr>';
        var r = await fetch('/Crm/Configuracion/api/etapas?soloActivas=false');
        va");
            // The load assumes the JSON carries a rows array, and an empty array produces the "Sin
            // etapas." row. Event handlers are attached after innerHTML is set, because replacing
            // innerHTML throws away the old buttons along with their listeners. Edit buttons
            // receive the same d.rows that built the table, so editing uses the data from the last
            // load without another request.
            WriteLiteral(@"r d = await r.json();
        if (!d.rows.length) { tbody.innerHTML = '<tr><td colspan=""7"" class=""text-center py-3 text-muted"">Sin etapas.</td></tr>'; return; }
        tbody.innerHTML = d.rows.map(e => `
            <tr>
                <td class=""ps-3""><span class=""badge"" style=""background:${e.colorHex || '#94a3b8'};width:30px;height:20px;"">&nbsp;</span></td>
                <td><strong>${esc(e.nombre)}</strong></td>
                <td class=""text-center"">${e.probabilidad}%</td>
                <td class=""text-center"">${e.orden}</td>
                <td class=""text-center small"">${e.esGanada ? '<span class=""badge bg-success"">GANADA</span>' : (e.esPerdida ? '<span class=""badge bg-danger"">PERDIDA</span>' : '—')}</td>
                <td class=""text-center"">${chk(e.activo)}</td>
                <td class=""pe-3 text-end"">
                    <button class=""btn btn-sm btn-outline-secondary btn-edit-e"" data-id=""${e.idEtapa}""><i class=""bi bi-pencil""></i></button>
                    <button class=""btn btn-sm btn-outline-danger ");
            // editarEtapa compares ids as strings because dataset.id is always a string, while
            // idEtapa from JSON may be a number, and "7" === 7 is false. limpiarEtapa restores the
            // markup defaults and hides any error left by an earlier save.
            WriteLiteral(@"btn-del-e"" data-id=""${e.idEtapa}"" title=""Desactivar""><i class=""bi bi-trash""></i></button>
                </td>
            </tr>`).join('');
        tbody.querySelectorAll('.btn-edit-e').forEach(b => b.addEventListener('click', () => editarEtapa(b.dataset.id, d.rows)));
        tbody.querySelectorAll('.btn-del-e').forEach(b => b.addEventListener('click', () => eliminarEtapa(b.dataset.id)));
    }

    function limpiarEtapa() {
        document.getElementById('eId').value = '';
        document.getElementById('eNombre').value = '';
        document.getElementById('eProb').value = 50;
        document.getElementById('eOrden').value = 1;
        document.getElementById('eColor').value = '#94a3b8';
        document.getElementById('eGanada').checked = false;
        document.getElementById('ePerdida').checked = false;
        document.getElementById('eActivo').checked = true;
        document.getElementById('eError').classList.add('d-none');
    }

    function editarEtapa(id, rows) {
        var e = rows.find(x ");
            // editarEtapa runs limpiarEtapa before filling the fields, so an old error message
            // does not carry into the new edit. eliminarEtapa sends a bodiless POST with only the
            // token header and does not read the response. The reload that follows shows the
            // outcome, and a deactivated stage stays listed because the load asks for
            // soloActivas=false.
            WriteLiteral(@"=> String(x.idEtapa) === String(id)); if (!e) return;
        limpiarEtapa();
        document.getElementById('eId').value = e.idEtapa;
        document.getElementById('eNombre').value = e.nombre;
        document.getElementById('eProb').value = e.probabilidad;
        document.getElementById('eOrden').value = e.orden;
        document.getElementById('eColor').value = e.colorHex || '#94a3b8';
        document.getElementById('eGanada').checked = e.esGanada;
        document.getElementById('ePerdida').checked = e.esPerdida;
        document.getElementById('eActivo').checked = e.activo;
        modalE.show();
    }

    async function eliminarEtapa(id) {
        if (!confirm('¿Desactivar etapa #' + id + '?')) return;
        await fetch('/Crm/Configuracion/api/etapas/' + id + '/eliminar', { method: 'POST', headers: { 'RequestVerificationToken': token } });
        cargarEtapas();
    }

    document.getElementById('btnNuevaEtapa').addEventListener('click', () => { limpiarEtapa(); modalE.show(); });
    document.getElementById('btnGuardarEtapa').addEventListene");
            // `this` is the Guardar button because the handler is a regular function, not an arrow
            // function. The name check runs before the button is disabled, so a failed check
            // leaves it clickable. Fallbacks after parseInt: an empty Probabilidad gives NaN and
            // then 0, an empty Orden gives 1, and "0" in Orden also becomes 1 because 0 is falsy.
            WriteLiteral(@"r('click', async function () {
        var err = document.getElementById('eError'); err.classList.add('d-none');
        var nombre = document.getElementById('eNombre').value.trim();
        if (!nombre) { err.textContent = 'Nombre requerido'; err.classList.remove('d-none'); return; }
        this.disabled = true;
        try {
            var idTxt = document.getElementById('eId').value;
            var body = {
                idEtapa: idTxt ? parseInt(idTxt, 10) : 0,
                nombre: nombre,
                probabilidad: parseInt(document.getElementById('eProb').value, 10) || 0,
                orden: parseInt(document.getElementById('eOrden').value, 10) || 1,
                esGanada: document.getElementById('eGanada').checked,
                esPerdida: document.getElementById('ePerdida').checked,
                colorHex: document.getElementById('eColor').value,
                activo: document.getElementById('eActivo').checked
            };
            var r = await fetch('/Crm/Configuracion/api/etapas/guardar', { method: 'POST', head");
            // A reply whose ok is false becomes an Error carrying d.error, or "Error" when that is
            // absent. A network failure or a reply that is not JSON also ends up in the catch
            // block and shows its own message. The finally block re-enables the button on every
            // path, and the modal hides and the list reloads only on success.
            WriteLiteral(@"ers: { 'Content-Type': 'application/json', 'RequestVerificationToken': token }, body: JSON.stringify(body) });
            var d = await r.json();
            if (!d.ok) throw new Error(d.error || 'Error');
            modalE.hide(); cargarEtapas();
        } catch (e) { err.textContent = e.message; err.classList.remove('d-none'); }
        finally { this.disabled = false; }
    });

    // ─── Motivos ───
    async function cargarMotivos() {
        var tbody = document.getElementById('tbodyMotivos');
        tbody.innerHTML = '<tr><td colspan=""5"" class=""text-center py-3 text-muted"">Cargando...</td></tr>';
        var r = await fetch('/Crm/Configuracion/api/motivos?soloActivos=false');
        var d = await r.json();
        if (!d.rows.length) { tbody.innerHTML = '<tr><td colspan=""5"" class=""text-center py-3 text-muted"">Sin motivos.</td></tr>'; return; }
        tbody.innerHTML = d.rows.map(m => `
            <tr>
                <td class=""ps-3""><span class=""badge bg");
            // The badge colour depends only on whether tipo equals 'GANADA'; any other value,
            // PERDIDA included, gets bg-danger. An empty or missing descripcion is shown as a dash
            // and passes through esc like the other text fields.
            WriteLiteral(@"-${m.tipo === 'GANADA' ? 'success' : 'danger'}"">${esc(m.tipo)}</span></td>
                <td><strong>${esc(m.nombre)}</strong></td>
                <td class=""small text-muted"">${esc(m.descripcion || '—')}</td>
                <td class=""text-center"">${chk(m.activo)}</td>
                <td class=""pe-3 text-end"">
                    <button class=""btn btn-sm btn-outline-secondary btn-edit-m"" data-id=""${m.idMotivo}""><i class=""bi bi-pencil""></i></button>
                    <button class=""btn btn-sm btn-outline-danger btn-del-m"" data-id=""${m.idMotivo}""><i class=""bi bi-trash""></i></button>
                </td>
            </tr>`).join('');
        tbody.querySelectorAll('.btn-edit-m').forEach(b => b.addEventListener('click', () => editarMotivo(b.dataset.id, d.rows)));
        tbody.querySelectorAll('.btn-del-m').forEach(b => b.addEventListener('click', () => eliminarMotivo(b.dataset.id)));
    }

    function limpiarMotivo() {
        document.getElementById('mId').val");
            // limpiarMotivo resets the type to GANADA. editarMotivo then overwrites every field
            // from the chosen row, and a missing descripcion becomes an empty textarea rather than
            // the text "null".
            WriteLiteral(@"ue = '';
        document.getElementById('mTipo').value = 'GANADA';
        document.getElementById('mNombre').value = '';
        document.getElementById('mDesc').value = '';
        document.getElementById('mActivo').checked = true;
        document.getElementById('mError').classList.add('d-none');
    }

    function editarMotivo(id, rows) {
        var m = rows.find(x => String(x.idMotivo) === String(id)); if (!m) return;
        limpiarMotivo();
        document.getElementById('mId').value = m.idMotivo;
        document.getElementById('mTipo').value = m.tipo;
        document.getElementById('mNombre').value = m.nombre;
        document.getElementById('mDesc').value = m.descripcion || '';
        document.getElementById('mActivo').checked = m.activo;
        modalM.show();
    }

    async function eliminarMotivo(id) {
        if (!confirm('¿Desactivar motivo #' + id + '?')) return;
        await fetch('/Crm/Configuracion/api/motivos/' + id + '/eliminar', { method: 'POST', headers: { 'RequestVerificationToken': token } });
      ");
            // A trimmed empty descripcion is sent as null, not as an empty string. Only the name
            // is checked here, because mTipo is a select that always holds one of its two options.
            WriteLiteral(@"  cargarMotivos();
    }

    document.getElementById('btnNuevoMotivo').addEventListener('click', () => { limpiarMotivo(); modalM.show(); });
    document.getElementById('btnGuardarMotivo').addEventListener('click', async function () {
        var err = document.getElementById('mError'); err.classList.add('d-none');
        var nombre = document.getElementById('mNombre').value.trim();
        if (!nombre) { err.textContent = 'Nombre requerido'; err.classList.remove('d-none'); return; }
        this.disabled = true;
        try {
            var idTxt = document.getElementById('mId').value;
            var body = {
                idMotivo: idTxt ? parseInt(idTxt, 10) : 0,
                tipo: document.getElementById('mTipo').value,
                nombre: nombre,
                descripcion: document.getElementById('mDesc').value.trim() || null,
                activo: document.getElementById('mActivo').checked
            };
            var r = await fetch('/Crm/Configuracion/api/motivos/guardar', { method: 'POST', headers: { 'Cont");
            // Templates load with soloActivas=false, so deactivated templates stay visible.
            // diasOffset is shown with a plus sign, so 3 appears as "+3". A duracionMinutos of 0
            // or null shows a dash because the test uses ||.
            WriteLiteral(@"ent-Type': 'application/json', 'RequestVerificationToken': token }, body: JSON.stringify(body) });
            var d = await r.json();
            if (!d.ok) throw new Error(d.error || 'Error');
            modalM.hide(); cargarMotivos();
        } catch (e) { err.textContent = e.message; err.classList.remove('d-none'); }
        finally { this.disabled = false; }
    });

    // ─── Plantillas Actividad ───
    async function cargarPlantillas() {
        var tbody = document.getElementById('tbodyPlantillas');
        tbody.innerHTML = '<tr><td colspan=""7"" class=""text-center py-3 text-muted"">Cargando...</td></tr>';
        var r = await fetch('/Crm/Configuracion/api/plantillas-actividad?soloActivas=false');
        var d = await r.json();
        if (!d.rows.length) { tbody.innerHTML = '<tr><td colspan=""7"" class=""text-center py-3 text-muted"">Sin plantillas.</td></tr>'; return; }
        tbody.innerHTML = d.rows.map(p => `
            <tr>
                <td class=""ps-3""><strong>${esc(p.no");
            // The template rows use their own button classes, btn-edit-pl and btn-del-pl. These
            // classes keep each table's listeners apart even though every tbody is rebuilt the
            // same way.
            WriteLiteral(@"mbre)}</strong></td>
                <td><span class=""badge bg-light text-dark border"">${esc(p.tipo)}</span></td>
                <td class=""small text-muted"">${esc(p.asuntoSugerido || '—')}</td>
                <td class=""text-center"">+${p.diasOffset}</td>
                <td class=""text-center"">${p.duracionMinutos || '—'}</td>
                <td class=""text-center"">${chk(p.activo)}</td>
                <td class=""pe-3 text-end"">
                    <button class=""btn btn-sm btn-outline-secondary btn-edit-pl"" data-id=""${p.idPlantilla}""><i class=""bi bi-pencil""></i></button>
                    <button class=""btn btn-sm btn-outline-danger btn-del-pl"" data-id=""${p.idPlantilla}""><i class=""bi bi-trash""></i></button>
                </td>
            </tr>`).join('');
        tbody.querySelectorAll('.btn-edit-pl').forEach(b => b.addEventListener('click', () => editarPlantilla(b.dataset.id, d.rows)));
        tbody.querySelectorAll('.btn-del-pl').forEach(b => b.addEventListener('click', () => eliminarPlantilla(b.dataset.id)));
    }");
            // The defaults Llamada, 1 and 30 match the markup, so a new template opens with the
            // same values it would have after a page reload.
            WriteLiteral(@"

    function limpiarPlantilla() {
        document.getElementById('plId').value = '';
        document.getElementById('plNombre').value = '';
        document.getElementById('plTipo').value = 'Llamada';
        document.getElementById('plOffset').value = 1;
        document.getElementById('plDur').value = 30;
        document.getElementById('plAsunto').value = '';
        document.getElementById('plNotas').value = '';
        document.getElementById('plActivo').checked = true;
        document.getElementById('plError').classList.add('d-none');
    }

    function editarPlantilla(id, rows) {
        var p = rows.find(x => String(x.idPlantilla) === String(id)); if (!p) return;
        limpiarPlantilla();
        document.getElementById('plId').value = p.idPlantilla;
        document.getElementById('plNombre').value = p.nombre;
        document.getElementById('plTipo').value = p.tipo;
        document.getElementById('plOffset').value = p.diasOffset;
        document.getElementById('plDur').value = p.du");
            // Because of "|| 30", a stored duration of 0 opens as 30 and is saved as 30 unless the
            // user changes it. Missing asunto and notas become empty fields.
            WriteLiteral(@"racionMinutos || 30;
        document.getElementById('plAsunto').value = p.asuntoSugerido || '';
        document.getElementById('plNotas').value = p.notasSugeridas || '';
        document.getElementById('plActivo').checked = p.activo;
        modalPl.show();
    }

    async function eliminarPlantilla(id) {
        if (!confirm('¿Desactivar plantilla #' + id + '?')) return;
        await fetch('/Crm/Configuracion/api/plantillas-actividad/' + id + '/eliminar', { method: 'POST', headers: { 'RequestVerificationToken': token } });
        cargarPlantillas();
    }

    document.getElementById('btnNuevaPlantilla').addEventListener('click', () => { limpiarPlantilla(); modalPl.show(); });
    document.getElementById('btnGuardarPlantilla').addEventListener('click', async function () {
        var err = document.getElementById('plError'); err.classList.add('d-none');
        var nombre = document.getElementById('plNombre').value.trim();
        if (!nombre) { err.textContent = 'Nombre requerido'; err.classList.remove('d-none'); return; }
        this.disa");
            // An empty offset is saved as 0. Duration falls back to 30 even when 0 is typed, so a
            // zero-minute duration cannot be stored from this form. Empty asunto and notas are
            // sent as null.
            WriteLiteral(@"bled = true;
        try {
            var idTxt = document.getElementById('plId').value;
            var body = {
                idPlantilla: idTxt ? parseInt(idTxt, 10) : 0,
                nombre: nombre,
                tipo: document.getElementById('plTipo').value,
                asuntoSugerido: document.getElementById('plAsunto').value.trim() || null,
                notasSugeridas: document.getElementById('plNotas').value.trim() || null,
                diasOffset: parseInt(document.getElementById('plOffset').value, 10) || 0,
                duracionMinutos: parseInt(document.getElementById('plDur').value, 10) || 30,
                activo: document.getElementById('plActivo').checked
            };
            var r = await fetch('/Crm/Configuracion/api/plantillas-actividad/guardar', { method: 'POST', headers: { 'Content-Type': 'application/json', 'RequestVerificationToken': token }, body: JSON.stringify(body) });
            var d = await r.json();
            if (!d.ok) throw new Error(d.error || 'Error');
            modalPl.hide(); cargarPlantillas();");
            // fmtMoney returns a dash for both null and undefined, because == null matches both.
            // Zero is still formatted, and 1500 becomes "$1,500.00" in es-MX with MXN. modalTp is
            // created here, still inside the load handler, before anything can show it.
            WriteLiteral(@"
        } catch (e) { err.textContent = e.message; err.classList.remove('d-none'); }
        finally { this.disabled = false; }
    });

    // ─── Tipos de Póliza ───
    var modalTp = new bootstrap.Modal(document.getElementById('modalTipoPol'));
    function fmtMoney(n) { if (n == null) return '—'; return new Intl.NumberFormat('es-MX',{style:'currency',currency:'MXN'}).format(n); }

    async function cargarTiposPoliza() {
        var tbody = document.getElementById('tbodyTiposPol');
        tbody.innerHTML = '<tr><td colspan=""9"" class=""text-center py-3 text-muted"">Cargando...</td></tr>';
        var r = await fetch('/Crm/Configuracion/api/tipos-poliza?soloActivos=false');
        var d = await r.json();
        if (!d.rows.length) { tbody.innerHTML = '<tr><td colspan=""9"" class=""text-center py-3 text-muted"">Sin tipos de póliza.</td></tr>'; return; }
        tbody.innerHTML = d.rows.map(t => `
            <tr>
                <td class=""ps-3""><span class=""badge"" style=""background:${t.color}""");
            // horasIncluidas uses == null, so a stored 0 prints as 0 and only null or missing
            // prints "ilim.". The badge background comes straight from t.color.
            WriteLiteral(@">${esc(t.codigo)}</span></td>
                <td><strong>${esc(t.nombre)}</strong></td>
                <td>${esc(t.tipoPoliza)}</td>
                <td>${esc(t.nivelSoporte || '—')}</td>
                <td class=""text-end"">${fmtMoney(t.tarifaMensual)}</td>
                <td class=""text-center"">${t.horasIncluidas == null ? 'ilim.' : t.horasIncluidas}</td>
                <td class=""text-center small"">${esc(t.cicloFacturacion)}</td>
                <td class=""text-center"">${chk(t.activo)}</td>
                <td class=""pe-3 text-end"">
                    <button class=""btn btn-sm btn-outline-secondary btn-edit-tp"" data-id=""${t.idPlan}""><i class=""bi bi-pencil""></i></button>
                    <button class=""btn btn-sm btn-outline-danger btn-del-tp"" data-id=""${t.idPlan}""><i class=""bi bi-trash""></i></button>
                </td>
            </tr>`).join('');
        tbody.querySelectorAll('.btn-edit-tp').forEach(b => b.addEventListener('click', () => editarTipoPol(b.dataset.id, d.rows)));
        tbody.querySelectorAll('.b");
            // limpiarTipoPol clears the eight free-text and number inputs in one loop, then sets
            // the selects, Vigencia, Orden, colour and the Activo box to their defaults.
            WriteLiteral(@"tn-del-tp').forEach(b => b.addEventListener('click', () => eliminarTipoPol(b.dataset.id)));
    }

    function limpiarTipoPol() {
        document.getElementById('tpId').value = '';
        ['tpCodigo','tpNombre','tpDesc','tpHoras','tpTarifa','tpHoraExtra','tpSla','tpCobertura'].forEach(id => document.getElementById(id).value = '');
        document.getElementById('tpTipo').value = 'Bolsa de Horas';
        document.getElementById('tpNivel').value = '';
        document.getElementById('tpCiclo').value = 'Mensual';
        document.getElementById('tpVigencia').value = 12;
        document.getElementById('tpOrden').value = 100;
        document.getElementById('tpColor').value = '#64748b';
        document.getElementById('tpActivo').checked = true;
        document.getElementById('tpError').classList.add('d-none');
    }

    function editarTipoPol(id, rows) {
        var t = rows.find(x => String(x.idPlan) ===");
            // tpHoras keeps a stored 0 because it tests == null, but the tariff, extra-hour rate
            // and SLA fields use ||, so a stored 0 opens as empty. For example, a tarifaMensual of
            // 0 shows a blank field, and saving without touching it sends null.
            WriteLiteral(@" String(id)); if (!t) return;
        limpiarTipoPol();
        document.getElementById('tpId').value = t.idPlan;
        document.getElementById('tpCodigo').value = t.codigo;
        document.getElementById('tpNombre').value = t.nombre;
        document.getElementById('tpDesc').value = t.descripcion || '';
        document.getElementById('tpTipo').value = t.tipoPoliza;
        document.getElementById('tpNivel').value = t.nivelSoporte || '';
        document.getElementById('tpHoras').value = t.horasIncluidas == null ? '' : t.horasIncluidas;
        document.getElementById('tpTarifa').value = t.tarifaMensual || '';
        document.getElementById('tpHoraExtra').value = t.tarifaHoraExtra || '';
        document.getElementById('tpSla').value = t.slaHorasRespuesta || '';
        document.getElementById('tpCobertura').value = t.cobertura || '';
        document.getElementById('tpCiclo').value = t.cicloFacturacion;
        document.getElementById('tpVigencia').value = t.vigenciaMeses;
        document.getElementById('tpOrden').value = t.orden;");
            // The colour falls back to #64748b when t.color is empty, because a color input needs
            // a valid hex value. The save below requires both código and nombre before it disables
            // the button.
            WriteLiteral(@"
        document.getElementById('tpColor').value = t.color || '#64748b';
        document.getElementById('tpActivo').checked = t.activo;
        modalTp.show();
    }

    async function eliminarTipoPol(id) {
        if (!confirm('¿Desactivar tipo de póliza #' + id + '?')) return;
        await fetch('/Crm/Configuracion/api/tipos-poliza/' + id + '/eliminar', { method: 'POST', headers: { 'RequestVerificationToken': token } });
        cargarTiposPoliza();
    }

    document.getElementById('btnNuevoTipoPol').addEventListener('click', () => { limpiarTipoPol(); modalTp.show(); });
    document.getElementById('btnGuardarTipoPol').addEventListener('click', async function () {
        var err = document.getElementById('tpError'); err.classList.add('d-none');
        var codigo = document.getElementById('tpCodigo').value.trim();
        var nombre = document.getElementById('tpNombre').value.trim();
        if (!codigo || !nombre) { err.textContent = 'Código y nombre requeridos'; err.classList.remove('d-none'); return; }
        this.disabled = true;
        try {
      ");
            // codigo and nombre use property shorthand and take the trimmed values checked above.
            // Each optional numeric field is sent as null when its input is empty; otherwise it
            // goes through parseInt for the whole-number fields or parseFloat for the two tariffs.
            WriteLiteral(@"      var idTxt = document.getElementById('tpId').value;
            var body = {
                idPlan: idTxt ? parseInt(idTxt, 10) : 0,
                codigo, nombre,
                descripcion: document.getElementById('tpDesc').value.trim() || null,
                tipoPoliza: document.getElementById('tpTipo').value,
                nivelSoporte: document.getElementById('tpNivel').value || null,
                horasIncluidas: document.getElementById('tpHoras').value ? parseInt(document.getElementById('tpHoras').value, 10) : null,
                tarifaMensual: document.getElementById('tpTarifa').value ? parseFloat(document.getElementById('tpTarifa').value) : null,
                tarifaHoraExtra: document.getElementById('tpHoraExtra').value ? parseFloat(document.getElementById('tpHoraExtra').value) : null,
                slaHorasRespuesta: document.getElementById('tpSla').value ? parseInt(document.getElementById('tpSla').value, 10) : null,
                cobertura: document.getElementById('tpCobertura').value.trim() || null,
               ");
            // cicloFacturacion is taken from the select without a fallback, because one of its
            // three options is always selected. The save, error handling and reload follow the
            // same pattern as the other three editors.
            WriteLiteral(@" cicloFacturacion: document.getElementById('tpCiclo').value,
                vigenciaMeses: parseInt(document.getElementById('tpVigencia').value, 10) || 12,
                orden: parseInt(document.getElementById('tpOrden').value, 10) || 100,
                color: document.getElementById('tpColor').value,
                activo: document.getElementById('tpActivo').checked
            };
            var r = await fetch('/Crm/Configuracion/api/tipos-poliza/guardar', { method: 'POST', headers: { 'Content-Type': 'application/json', 'RequestVerificationToken': token }, body: JSON.stringify(body) });
            var d = await r.json();
            if (!d.ok) throw new Error(d.error || 'Error');
            modalTp.hide(); cargarTiposPoliza();
        } catch (e) { err.textContent = e.message; err.classList.remove('d-none'); }
        finally { this.disabled = false; }
    });

    // ─── Productos / Licencias (solo lectura) ───
    async function cargarProductosLic() {
        var tbody = document.getElementById('tbodyProductosLic');
        tbody.innerHTML = '<tr><td colspan=""2"" class=""text-center py");
            // Product rows show producto through esc and cantidad as a badge. This table has no
            // action column and its load attaches no listeners. When there are no rows, a message
            // explains how products come to appear.
            WriteLiteral(@"-3 text-muted"">Cargando...</td></tr>';
        var r = await fetch('/Crm/Configuracion/api/productos-licencias');
        var d = await r.json();
        if (!d.rows.length) {
            tbody.innerHTML = '<tr><td colspan=""2"" class=""text-center py-3 text-muted"">Sin productos. Da de alta licencias en el módulo de Licencias y aparecerán aquí.</td></tr>';
            return;
        }
        tbody.innerHTML = d.rows.map(p => `
            <tr>
                <td class=""ps-3""><strong>${esc(p.producto)}</strong></td>
                <td class=""text-end pe-3""><span class=""badge bg-primary"">${p.cantidad}</span></td>
            </tr>`).join('');
    }

    // Cargar todas las tabs (las inactivas se ven al hacer click)
    cargarEtapas();
    document.querySelector('[data-bs-target=""#tabMotivos""]').addEventListener('click', cargarMotivos);
    document.querySelector('[data-bs-target=""#tabPlantillas""]').addEventListener('click', cargarPlantillas);
    document.querySelector('[data-bs-target=""#tabTiposPoliza""]').addEventListener('click', cargarTiposPoliza);
    document.querySelector('[data-bs-target=""#tabProductosLic");
            // Only the stages table loads immediately. The other four load on every click of their
            // tab, so each click issues a fresh request and redraws the table. The stages tab has
            // no click listener, so its table refreshes only after a stage is saved or
            // deactivated.
            WriteLiteral("\"]\').addEventListener(\'click\', cargarProductosLic);\n});\n</");
            // Closes the script tag, the last output of the page body.
            WriteLiteral("script>\n");
        }
    }
}
#pragma warning restore 1591
