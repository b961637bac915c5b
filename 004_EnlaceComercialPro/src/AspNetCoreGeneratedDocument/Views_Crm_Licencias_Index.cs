/*
 * Renders the license directory page: a header with search and action buttons, six KPI cards, a
 * license table, and three Bootstrap modals for create/edit, renewal and client transfer, followed
 * by an antiforgery token and the script that drives them. ExecuteAsync sets the shared layout,
 * then writes the markup, the token and the script, in that order, because the script reads the
 * token's hidden input once the DOM is loaded. No server model is rendered. The script fetches
 * licenses, companies and catalog products from JSON endpoints under /Crm/Licencias/api, keeps
 * them in memory, filters and renders the rows, and reloads the list after its change requests.
 */
#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_Crm_Licencias_Index), @"mvc.1.0.view", @"/Views/Crm/Licencias/Index.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using global::System;
    using global::System.Collections.Generic;
    using global::System.Linq;
    using global::System.Threading.Tasks;
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;

    /// <summary>
    /// The Identifier metadata and the assembly-level RazorCompiledItem attribute tie this class to
    /// /Views/Crm/Licencias/Index.cshtml, so that is the view path an action must resolve to reach
    /// it. CreateNewOnMetadataUpdate asks hot-reload metadata updates to replace the type instead
    /// of editing it in place. The base RazorPage&lt;dynamic&gt; declares no model type, and the
    /// page never reads Model. All license data arrives later through the script's fetch calls, not
    /// from the action that returns the view.
    /// </summary>
    [Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Crm/Licencias/Index.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_Crm_Licencias_Index : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #line hidden
        /// <summary>
        /// Takes no arguments and does nothing. The view activator creates the page and only then
        /// fills the RazorInject properties below, so nothing injected is available at construction
        /// time and no setup belongs here.
        /// </summary>
        public Views_Crm_Licencias_Index()
        {
        }

        #pragma warning disable 1998
        /// <summary>
        /// Writes the page body into the output buffer. Warning 1998 is disabled because the method
        /// is async yet awaits nothing, so it completes synchronously. The markup and the script
        /// form one contract: the script looks up element ids from the markup with getElementById.
        /// If an id is renamed on only one side, the lookup returns null and the call on it throws;
        /// a throw during setup stops the rest of the DOMContentLoaded handler. Inline onclick
        /// attributes, in the markup and in the rows the script builds, call functions the script
        /// assigns to window, because the handler's local functions cannot be reached from
        /// attributes.
        /// </summary>
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
            // The layout wraps this output as its body. The script creates bootstrap.Modal objects
            // as soon as DOMContentLoaded fires, so Bootstrap's JavaScript has to be loaded by
            // then. The bi-* icon classes used throughout need the Bootstrap Icons stylesheet, and
            // this markup references neither.
            this.Layout = "~/Views/Shared/_Layout.cshtml";
// Static markup for the page. In this verbatim string a doubled quote is written out as a single
// one. Rows build their badge class as est- plus the value estatusCalculado returns, so the est-*
// rules must cover VIGENTE, ACTIVA, POR_VENCER, VENCIDA, SUSPENDIDA and CANCELADA; a new status
// without a rule renders unstyled. The table has seven columns, and the loading, empty and error
// rows all span 7. KPI values show 0 and $0 until the script fills them. The lEstatus select lists
// only stored statuses, because POR_VENCER and ACTIVA are derived in the browser.
WriteLiteral(@"
<style>
    .lic-kpi { background:#fff; border:1px solid #e2e8f0; border-radius:12px; padding:16px; display:flex; align-items:center; gap:12px; height:100% }
    .lic-kpi .icon { width:40px; height:40px; border-radius:50%; display:inline-flex; align-items:center; justify-content:center; flex-shrink:0; font-size:1.05rem }
    .lic-kpi .icon-total { background:#eff6ff; color:#2563eb }
    .lic-kpi .icon-ok { background:#dcfce7; color:#16a34a }
    .lic-kpi .icon-warn { background:#fef3c7; color:#d97706 }
    .lic-kpi .icon-err { background:#fee2e2; color:#dc2626 }
    .lic-kpi .icon-money-m { background:#f0fdf4; color:#15803d }
    .lic-kpi .icon-money-a { background:#ecfeff; color:#0e7490 }
    .lic-kpi .val { font-size:1.5rem; font-weight:700; line-height:1; color:#0f172a }
    .lic-kpi .lbl { font-size:.72rem; color:#64748b; margin-top:2px }
    .badge-saas { display:inline-block; padding:1px 7px; border-radius:5px; font-size:.65rem; font-weight:700;
                  background:#7c3aed; color:#fff; margin-left:4px; vertical-align:middle }
    .producto-codigo { font-family:'Cascadia Code',Consolas,monospace; font-size:.7rem; color:#64748b }
    .est-badge { display:inline-block; padding:3px 10px; border-radius:6px; font-size:.7rem; font-weight:700; letter-spacing:.04em }
    .est-VIGENTE, .est-ACTIVA { background:#dcfce7; color:#166534 }
    .est-POR_VENCER { background:#fef3c7; color:#a16207 }
    .est-VENCIDA { background:#fee2e2; color:#991b1b }
    .est-SUSPENDIDA, .est-CANCELADA { background:#e2e8f0; color:#475569 }
    .table-licencias thead { background:#f8fafc; border-top:3px solid #7c3aed }
    .row-hover:hover { background:#f8fafc }
    .dropdown-item-danger { color:#dc2626 }
    .dropdown-item-danger:hover { background:#fee2e2; color:#991b1b }
    .dropdown-item-warn { color:#a16207 }
    .dropdown-item-warn:hover { background:#fef3c7 }
</style>

<div class=""container-fluid py-3"">
    <!-- Header -->
    <div class=""d-flex justify-content-between align-items-end mb-3"">
        <div>
            <h3 class=""mb-1""><i class=""bi bi-key text-warning me-2""></i>Directorio de Licencias</h3>
            <p class=""text-muted mb-0 small"">Gestiona las vigencias y números de serie de tus clientes.</p>
        </div>
        <div class=""d-flex gap-2 align-items-end"">
            <div style=""width:280px"">
                <input id=""fBuscar"" type=""text"" class=""form-control form-control-sm"" placeholder=""Buscar producto, empresa, serie..."">
            </div>
            <button class=""btn btn-sm btn-outline-success"" onclick=""exportar()"" title=""Exportar a Excel""><i class=""bi bi-file-earmark-excel""></i></button>
            <button class=""btn btn-sm btn-outline-warning"" id=""btnPorVencer"" onclick=""togglePorVencer()"" title=""Ver solo próximas a vencer""><i class=""bi bi-bell""></i></button>
            <button class=""btn btn-sm btn-outline-primary"" onclick=""window.print()"" title=""Imprimir""><i class=""bi bi-printer""></i></button>
            <button id=""btnNueva"" class=""btn btn-primary""><i class=""bi bi-plus-lg me-1""></i>Nueva licencia</button>
        </div>
    </div>

    <!-- 6 KPI Cards -->
    <div class=""row g-2 mb-3"">
        <div class=""col-md-2""><div class=""lic-kpi""><div class=""icon icon-total""><i class=""bi bi-key-fill""></i></div><div><div class=""val"" id=""kpiTotal"">0</div><div class=""lbl"">Total</div></div></div></div>
        <div class=""col-md-2""><div class=""lic-kpi""><div class=""icon icon-ok""><i class=""bi bi-check-circle""></i></div><div><div class=""val"" id=""kpiActivas"">0</div><div class=""lbl"">Activas</div></div></div></div>
        <div class=""col-md-2""><div class=""lic-kpi""><div class=""icon icon-warn""><i class=""bi bi-exclamation-triangle""></i></div><div><div class=""val"" id=""kpiPorVencer"">0</div><div class=""lbl"">Por vencer</div></div></div></div>
        <div class=""col-md-2""><div class=""lic-kpi""><div class=""icon icon-err""><i class=""bi bi-x-circle""></i></div><div><div class=""val"" id=""kpiVencidas"">0</div><div class=""lbl"">Vencidas</div></div></div></div>
        <div class=""col-md-2""><div class=""lic-kpi""><div class=""icon icon-money-m""><i class=""bi bi-currency-dollar""></i></div><div><div class=""val"" id=""kpiIngresoMensual"">$0</div><div class=""lbl"">Ingreso Mensual</div></div></div></div>
        <div class=""col-md-2""><div class=""lic-kpi""><div class=""icon icon-money-a""><i class=""bi bi-currency-dollar""></i></div><div><div class=""val"" id=""kpiIngresoAnual"">$0</div><div class=""lbl"">Ingreso Anual</div></div></div></div>
    </div>

    <!-- Tabla -->
    <div class=""card border-0 shadow-sm"">
        <div class=""table-responsive"">
            <table class=""table table-licencias mb-0 align-middle"">
                <thead>
                    <tr style=""font-size:.72rem;color:#64748b;text-transform:uppercase;letter-spacing:.04em"">
                        <th class=""ps-3 py-2"">Producto / Serie</th>
                        <th class=""py-2"">Empresa cliente</th>
                        <th class=""py-2"">Tipo</th>
                        <th class=""py-2 text-center"">Usuarios</th>
                        <th class=""py-2"">Vencimiento</th>
                        <th class=""py-2"">Estatus</th>
                        <th class=""pe-3 py-2 text-end"">Acciones</th>
                    </tr>
                </thead>
                <tbody id=""tbody""><tr><td colspan=""7"" class=""text-center py-4 text-muted"">Cargando...</td></tr></tbody>
            </table>
        </div>
    </div>
</div>

<!-- Modal Editar/Crear -->
<div class=""modal fade"" id=""modalLic"" tabindex=""-1"">
    <div class=""modal-dialog modal-lg modal-dialog-scrollable"">
        <div class=""modal-content"">
            <div class=""modal-header border-0 pb-0"">
                <h5 class=""modal-title mx-auto fw-bold"" id=""modalLicTitulo"">Nueva licencia</h5>
                <button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button>
            </div>
            <div class=""modal-body"">
                <input type=""hidden"" id=""lId"">
                <!-- Selector plantilla (estilo CRM original) -->
                <div id=""boxPlantillaLic"" class=""mb-3 p-3 rounded"" style=""background:#f0fdf4;border:1px solid #bbf7d0"">
                    <label class=""form-label small mb-1 fw-bold""><i class=""bi bi-magic me-1 text-success""></i>Aplicar plantilla del catálogo (opcional)</label>
                    <select id=""lProductoCat"" class=""form-select form-select-sm"">
                        <option value="""">— Configurar manual —</option>
                    </select>
                    <small class=""text-muted"" style=""font-size:.7rem"">Pre-llena producto, tipo, costo, ciclo, usuarios y vencimiento.</small>
                </div>

                <div class=""row g-2"">
                    <div class=""col-md-6""><label class=""form-label small"">Producto <span class=""text-danger"">*</span></label>
                        <input id=""lProducto"" type=""text"" class=""form-control form-control-sm"" placeholder=""Ej.: BriteVex Comercial Premium"" required>
                    </div>
                    <div class=""col-md-6""><label class=""form-label small"">Empresa cliente</label>
                        <div class=""position-relative"">
                            <input id=""lEmpresaTexto"" type=""text"" class=""form-control form-control-sm"" placeholder=""Sin empresa asignada"" autocomplete=""off"">
                            <input id=""lIdEmpresa"" type=""hidden"">
                            <div id=""lEmpresaDropdown"" class=""position-absolute w-100 bg-white border rounded shadow-sm"" style=""display:none;max-height:220px;overflow-y:auto;z-index:1080;top:calc(100% + 2px)""></div>
                        </div>
                        <small id=""lEmpresaHint"" class=""text-muted"" style=""font-size:.7rem"">&nbsp;</small>
                    </div>

                    <div class=""col-md-4""><label class=""form-label small"">N° de serie</label><input id=""lSerie"" type=""text"" class=""form-control form-control-sm""></div>
                    <div class=""col-md-4""><label class=""form-label small"">Versión</label><input id=""lVersion"" type=""text"" class=""form-control form-control-sm"" placeholder=""13.0.5""></div>
                    <div class=""col-md-4""><label class=""form-label small"">Alias / etiqueta</label><input id=""lAlias"" type=""text"" class=""form-control form-control-sm"" placeholder=""Servidor principal""></div>

                    <div class=""col-md-3""><label class=""form-label small"">Tipo</label><select id=""lTipo"" class=""form-select form-select-sm"">
                        <option value="""">—</option>
                        <option value=""Comercial"">Comercial</option>
                        <option value=""Anual"">Anual</option>
                        <option value=""Mensual"">Mensual</option>
                        <option value=""SaaS"">SaaS</option>
                        <option value=""Servidor"">Servidor</option>
                        <option value=""Cliente"">Cliente</option>
                        <option value=""Contabilidad"">Contabilidad</option>
                        <option value=""Nóminas"">Nóminas</option>
                    </select></div>
                    <div class=""col-md-3""><label class=""form-label small"">Instalación</label><select id=""lInstalacion"" class=""form-select form-select-sm"">
                        <option value="""">—</option>
                        <option value=""On-premise"">On-premise</option>
                        <option value=""Cloud"">Cloud</option>
                        <option value=""Híbrido"">Híbrido</option>
                        <option value=""Local"">Local</option>
                    </select></div>
                    <div class=""col-md-2""><label class=""form-label small"">Usuarios</label><input id=""lUsuarios"" type=""number"" min=""1"" value=""1"" class=""form-control form-control-sm""></div>
                    <div class=""col-md-4""><label class=""form-label small"">Agente asignado</label><input id=""lAgente"" type=""text"" class=""form-control form-control-sm""></div>

                    <div class=""col-md-3""><label class=""form-label small"">Fecha compra</label><input id=""lAdq"" type=""date"" class=""form-control form-control-sm""></div>
                    <div class=""col-md-3""><label class=""form-label small"">Vencimiento <span class=""text-danger"">*</span></label><input id=""lVence"" type=""date"" class=""form-control form-control-sm""></div>
                    <div class=""col-md-3""><label class=""form-label small"">Costo mensual</label><input id=""lCosto"" type=""number"" min=""0"" step=""0.01"" class=""form-control form-control-sm""></div>
                    <div class=""col-md-3""><label class=""form-label small"">Ciclo</label><select id=""lCiclo"" class=""form-select form-select-sm"">
                        <option value="""">—</option>
                        <option value=""Mensual"">Mensual</option>
                        <option value=""Trimestral"">Trimestral</option>
                        <option value=""Anual"">Anual</option>
                    </select></div>

                    <div class=""col-md-3""><label class=""form-label small"">Valor renovación</label><input id=""lValorRen"" type=""number"" min=""0"" step=""0.01"" class=""form-control form-control-sm""></div>
                    <div class=""col-md-4 d-flex align-items-end pb-2"">
                        <div class=""form-check form-switch"">
                            <input id=""lSuscripcion"" type=""checkbox"" class=""form-check-input"">
                            <label for=""lSuscripcion"" class=""form-check-label small ms-1"">Suscripción (auto-renovación)</label>
                        </div>
                    </div>
                    <div class=""col-md-5""><label class=""form-label small"">Estatus</label><select id=""lEstatus"" class=""form-select form-select-sm"">
                        <option value=""VIGENTE"">Vigente</option>
                        <option value=""VENCIDA"">Vencida</option>
                        <option value=""SUSPENDIDA"">Suspendida</option>
                        <option value=""CANCELADA"">Cancelada</option>
                    </select></div>

                    <div class=""col-md-12""><label class=""form-label small"">Notas</label><textarea id=""lNotas"" class=""form-control form-control-sm"" rows=""2""></textarea></div>
                </div>
                <div class=""alert alert-danger d-none mt-3"" id=""lError""></div>
            </div>
            <div class=""modal-footer border-0 justify-content-center"">
                <button type=""button"" id=""btnGuardarLic"" class=""btn btn-primary px-4""><i class=""bi bi-check2 me-1""></i><span id=""btnGuardarLicTxt"">Crear licencia</span></button>
                <button type=""button"" class=""btn btn-secondary"" data-bs-dismiss=""modal"">Cancelar</button>
            </div>
        </div>
    </div>
</div>

<!-- Modal Renovar -->
<div class=""modal fade"" id=""modalRenovarLic"" tabindex=""-1"">
    <div class=""modal-dialog"">
        <div class=""modal-content"">
            <div class=""modal-header""><h5 class=""modal-title""><i class=""bi bi-arrow-repeat me-1""></i>Renovar licencia</h5><button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button></div>
            <div class=""modal-body"">
                <input type=""hidden"" id=""rlId"">
                <div class=""mb-3"">
                    <label class=""form-label small"">Meses a extender</label>
                    <input id=""rlMeses"" type=""number"" min=""1"" max=""60"" value=""12"" class=""form-control"">
                </div>
                <div class=""mb-3"">
                    <label class=""form-label small"">Costo de renovación</label>
                    <input id=""rlCosto"" type=""number"" min=""0"" step=""0.01"" class=""form-control"" placeholder=""Ej.: 4250.00"">
                </div>
                <div class=""mb-3"">
                    <label class=""form-label small"">Notas</label>
                    <textarea id=""rlNotas"" class=""form-control"" rows=""2""></textarea>
                </div>
            </div>
            <div class=""modal-footer"">
                <button type=""button"" class=""btn btn-secondary btn-sm"" data-bs-dismiss=""modal"">Cancelar</button>
                <button type=""button"" class=""btn btn-success btn-sm"" onclick=""confirmarRenovacion()"">Renovar</button>
            </div>
        </div>
    </div>
</div>

<!-- Modal Transferir cliente -->
<div class=""modal fade"" id=""modalTransferir"" tabindex=""-1"">
    <div class=""modal-dialog"">
        <div class=""modal-content"">
            <div class=""modal-header""><h5 class=""modal-title""><i class=""bi bi-arrow-left-right me-1""></i>Transferir a otro cliente</h5><button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button></div>
            <div class=""modal-body"">
                <input type=""hidden"" id=""trId"">
                <p class=""small text-muted"">La licencia cambiará de empresa titular. Esta acción queda registrada en el historial.</p>
                <div class=""mb-2"">
                    <label class=""form-label small"">Empresa actual</label>
                    <input id=""trEmpresaActual"" type=""text"" class=""form-control form-control-sm"" readonly>
                </div>
                <div class=""mb-3"">
                    <label class=""form-label small"">Empresa destino *</label>
                    <div class=""position-relative"">
                        <input id=""trEmpresaTexto"" type=""text"" class=""form-control form-control-sm"" placeholder=""Buscar razón social o RFC..."" autocomplete=""off"">
                        <input id=""trIdEmpresa"" type=""hidden"">
                        <div id=""trEmpresaDropdown"" class=""position-absolute w-100 bg-white border rounded shadow-sm"" style=""display:none;max-height:220px;overflow-y:auto;z-index:1080;top:calc(100% + 2px)""></div>
                    </div>
                </div>
                <div class=""mb-3"">
                    <label class=""form-label small"">Motivo (opcional)</label>
                    <textarea id=""trMotivo"" class=""form-control form-control-sm"" rows=""2"" placeholder=""Ej.: cesión por adquisición corporativa""></textarea>
                </div>
                <div class=""alert alert-danger d-none"" id=""trError""></div>
            </div>
            <div class=""modal-footer"">
                <button type=""button"" class=""btn btn-secondary btn-sm"" data-bs-dismiss=""modal"">Cancelar</button>
                <button type=""button"" class=""btn btn-primary btn-sm"" onclick=""confirmarTransferencia()"">Transferir</button>
            </div>
        </div>
    </div>
</div>

");
            // Html.AntiForgeryToken emits a hidden input named __RequestVerificationToken, written
            // as HTML content without re-encoding. The script reads its value once at startup and
            // sends it as the RequestVerificationToken header on every POST: save, renew,
            // transfer, status change and delete. Those requests carry JSON rather than form
            // fields, which is why the header is used. The input must exist before the script's
            // querySelector runs. If it is missing, querySelector returns null, reading .value
            // throws, and none of the page's handlers get bound.
            Write(
Html.AntiForgeryToken()
            );
            // diasParaVencer zeroes the time on today and on the expiry and floors the gap in
            // days. An expiry 30 days ahead gives 30, which estatusCalculado maps to POR_VENCER
            // (30 or fewer); 31 gives VIGENTE, and -1 gives VENCIDA. A stored SUSPENDIDA or
            // CANCELADA wins over any date, and with no expiry the stored status, or ACTIVA,
            // stays. KPIs, badges, the bell filter and the CSV export use this derived status, but
            // the Suspend/Reactivate choice reads the stored one. A catalog pick fills only empty
            // fields. With vigenciaMeses 12 and both dates empty, today becomes the purchase date
            // and the expiry lands twelve months on.
            WriteLiteral(@"

<script>
document.addEventListener('DOMContentLoaded', function () {
    var token = document.querySelector('input[name=""__RequestVerificationToken""]').value;
    var modal = new bootstrap.Modal(document.getElementById('modalLic'));
    var modalRn = new bootstrap.Modal(document.getElementById('modalRenovarLic'));
    var modalTr = new bootstrap.Modal(document.getElementById('modalTransferir'));

    var todas = [];
    var empresasCache = [];
    var catalogoCache = [];
    var busqueda = '';
    var filtroPorVencer = false;

    function esc(s) { return (s == null ? '' : String(s)).replace(/[&<>""']/g, c => ({'&':'&amp;','<':'&lt;','>':'&gt;','""':'&quot;',""'"":'&#39;'})[c]); }
    function moneyShort(n) { if (n == null) return '$0'; return new Intl.NumberFormat('es-MX', {style:'currency', currency:'MXN', maximumFractionDigits: 2}).format(n); }
    function fmtFecha(d) { if (!d) return '—'; try { return new Date(d).toLocaleDateString('es-MX'); } catch { return d; } }

    function diasParaVencer(fecha) {
        if (!fecha) return null;
        var hoy = new Date(); hoy.setHours(0,0,0,0);
        var v = new Date(fecha); v.setHours(0,0,0,0);
        return Math.floor((v - hoy) / (1000*60*60*24));
    }

    function estatusCalculado(l) {
        if (l.estatus === 'SUSPENDIDA' || l.estatus === 'CANCELADA') return l.estatus;
        var d = diasParaVencer(l.fechaVencimiento);
        if (d == null) return l.estatus || 'ACTIVA';
        if (d < 0) return 'VENCIDA';
        if (d <= 30) return 'POR_VENCER';
        return 'VIGENTE';
    }

    function actualizarKpis() {
        var total = todas.length;
        var act = 0, pv = 0, vc = 0;
        for (var l of todas) {
            var e = estatusCalculado(l);
            if (e === 'VIGENTE' || e === 'ACTIVA') act++;
            else if (e === 'POR_VENCER') pv++;
            else if (e === 'VENCIDA') vc++;
        }
        document.getElementById('kpiTotal').textContent = total;
        document.getElementById('kpiActivas').textContent = act;
        document.getElementById('kpiPorVencer').textContent = pv;
        document.getElementById('kpiVencidas').textContent = vc;
        cargarIngresos();
    }

    async function cargarIngresos() {
        try {
            var r = await fetch('/Crm/Licencias/api/ingresos-proyectados');
            var d = await r.json();
            if (d.ok && d.ingresos) {
                document.getElementById('kpiIngresoMensual').textContent = moneyShort(d.ingresos.ingresoMensual);
                document.getElementById('kpiIngresoAnual').textContent = moneyShort(d.ingresos.ingresoAnual);
            }
        } catch { /* silent */ }
    }

    function aplicarFiltros() {
        var q = busqueda.trim().toLowerCase();
        return todas.filter(l => {
            if (filtroPorVencer) {
                var e = estatusCalculado(l);
                if (e !== 'POR_VENCER' && e !== 'VENCIDA') return false;
            }
            if (q) {
                var hay = (l.producto||'') + ' ' + (l.numeroSerie||'') + ' ' + (l.empresaRazon||'') + ' ' + (l.empresaRfc||'');
                if (hay.toLowerCase().indexOf(q) < 0) return false;
            }
            return true;
        });
    }

    function render() {
        var tbody = document.getElementById('tbody');
        var rows = aplicarFiltros();
        if (!rows.length) { tbody.innerHTML = '<tr><td colspan=""7"" class=""text-center py-4 text-muted"">Sin licencias para este filtro.</td></tr>'; return; }
        tbody.innerHTML = rows.map(l => {
            var dias = diasParaVencer(l.fechaVencimiento);
            var labelDias = '';
            if (dias != null) {
                if (dias < 0) labelDias = '<span class=""text-danger small"">(venció)</span>';
                else if (dias === 0) labelDias = '<span class=""text-warning small"">(hoy)</span>';
                else labelDias = '<span class=""text-muted small"">('+dias+'d)</span>';
            }
            var est = estatusCalculado(l);
            var estLabel = est === 'POR_VENCER' ? 'POR VENCER' : est;
            var saasBadge = l.esSuscripcion ? '<span class=""badge-saas"">SaaS</span>' : '';
            var codigoTxt = l.productoCodigo ? esc(l.productoCodigo) : '';
            var contextRenovaciones = l.renovaciones > 0 ? ' · <span class=""text-muted small"">R'+l.renovaciones+'</span>' : '';
            return `
            <tr class=""row-hover"">
                <td class=""ps-3 py-3"">
                    <div class=""fw-semibold"">${esc(l.producto || '—')} ${saasBadge}</div>
                    <div class=""producto-codigo"">${codigoTxt}${l.numeroSerie ? (codigoTxt ? ' · ' : '') + esc(l.numeroSerie) : ''}</div>
                </td>
                <td>
                    <div>${esc(l.empresaRazon || '—')}</div>
                    ${l.empresaRfc ? '<div class=""producto-codigo"">'+esc(l.empresaRfc)+'</div>' : ''}
                </td>
                <td><span class=""small"">${esc(l.tipoLicencia || '—')}</span>${contextRenovaciones}</td>
                <td class=""text-center"">${l.usuarios || 1}</td>
                <td><div>${fmtFecha(l.fechaVencimiento)}</div><div>${labelDias}</div></td>
                <td><span class=""est-badge est-${est}"">${estLabel}</span></td>
                <td class=""pe-3 text-end"">
                    <div class=""dropdown"">
                        <button class=""btn btn-sm btn-light"" data-bs-toggle=""dropdown""><i class=""bi bi-three-dots""></i></button>
                        <ul class=""dropdown-menu dropdown-menu-end shadow-sm"">
                            <li><a class=""dropdown-item small"" href=""/Crm/Licencias/detalle/${l.idLicencia}""><i class=""bi bi-eye me-2""></i>Ver detalle</a></li>
                            <li><a class=""dropdown-item small btn-edit"" href=""javascript:void(0)"" data-id=""${l.idLicencia}""><i class=""bi bi-pencil me-2""></i>Editar</a></li>
                            <li><a class=""dropdown-item small"" href=""javascript:void(0)"" onclick=""abrirRenovar(${l.idLicencia})""><i class=""bi bi-arrow-repeat me-2""></i>Renovar</a></li>
                            <li><a class=""dropdown-item small"" href=""javascript:void(0)"" onclick=""abrirTransferir(${l.idLicencia}, '${esc((l.empresaRazon||'').replace(/'/g,""\\'""))}')""><i class=""bi bi-arrow-left-right me-2""></i>Transferir cliente</a></li>
                            <li><hr class=""dropdown-divider""></li>
                            ${(l.estatus === 'SUSPENDIDA' || l.estatus === 'VENCIDA' || l.estatus === 'CANCELADA')
                                ? `<li><a class=""dropdown-item small"" href=""javascript:void(0)"" onclick=""cambiarEstatus(${l.idLicencia}, 'VIGENTE')""><i class=""bi bi-play-circle me-2""></i>Reactivar</a></li>`
                                : `<li><a class=""dropdown-item small dropdown-item-warn"" href=""javascript:void(0)"" onclick=""cambiarEstatus(${l.idLicencia}, 'SUSPENDIDA')""><i class=""bi bi-pause-circle me-2""></i>Suspender</a></li>`
                            }
                            <li><hr class=""dropdown-divider""></li>
                            <li><a class=""dropdown-item small dropdown-item-danger"" href=""javascript:void(0)"" onclick=""eliminar(${l.idLicencia})""><i class=""bi bi-trash me-2""></i>Eliminar</a></li>
                        </ul>
                    </div>
                </td>
            </tr>`;
        }).join('');
        tbody.querySelectorAll('.btn-edit').forEach(b => b.addEventListener('click', () => editar(b.dataset.id)));
    }

    async function cargar() {
        try {
            var r = await fetch('/Crm/Licencias/api/listar');
            var d = await r.json();
            if (!d.ok) throw new Error();
            todas = d.rows || [];
            actualizarKpis();
            render();
        } catch (e) {
            document.getElementById('tbody').innerHTML = '<tr><td colspan=""7"" class=""text-center py-3 text-danger"">Error al cargar.</td></tr>';
        }
    }

    async function cargarEmpresas() {
        try {
            var r = await fetch('/Crm/Licencias/api/empresas');
            var d = await r.json();
            if (d.ok) empresasCache = d.rows || [];
        } catch { empresasCache = []; }
    }

    function renderDropdownEmpresas(dropdownId, q, onSelect) {
        var dd = document.getElementById(dropdownId);
        var lc = q.toLowerCase();
        var resultados = lc
            ? empresasCache.filter(e => (e.razonSocial||'').toLowerCase().indexOf(lc) >= 0 || (e.nombreComercial||'').toLowerCase().indexOf(lc) >= 0 || (e.rfc||'').toLowerCase().indexOf(lc) >= 0)
            : empresasCache.slice(0, 20);
        if (resultados.length === 0) { dd.innerHTML = '<div class=""p-2 small text-muted"">Sin coincidencias.</div>'; dd.style.display = ''; return; }
        dd.innerHTML = resultados.slice(0, 30).map(e => `
            <div class=""p-2 small empresa-opt"" data-id=""${e.idEmpresa}"" data-razon=""${esc(e.razonSocial||'')}"" data-rfc=""${esc(e.rfc||'')}"" style=""cursor:pointer;border-bottom:1px solid #f1f5f9"">
                <strong>${esc(e.razonSocial || e.nombreComercial || '')}</strong>
                ${e.rfc ? '<span class=""text-muted ms-2"">'+esc(e.rfc)+'</span>' : ''}
            </div>`).join('');
        dd.style.display = '';
        dd.querySelectorAll('.empresa-opt').forEach(opt => {
            opt.addEventListener('mouseover', () => opt.style.background = '#eff6ff');
            opt.addEventListener('mouseout', () => opt.style.background = '');
            opt.addEventListener('click', () => onSelect(opt.dataset.id, opt.dataset.razon, opt.dataset.rfc));
        });
    }

    function bindEmpresaAutocomplete(inputId, dropdownId, hintId, hiddenId) {
        var input = document.getElementById(inputId);
        var dd = document.getElementById(dropdownId);
        function onSelect(id, razon, rfc) {
            document.getElementById(hiddenId).value = id;
            input.value = razon;
            if (hintId) document.getElementById(hintId).innerHTML = '<i class=""bi bi-check-circle text-success me-1""></i>ID #'+id+(rfc?' · '+esc(rfc):'');
            dd.style.display = 'none';
        }
        input.addEventListener('input', function () {
            document.getElementById(hiddenId).value = '';
            if (hintId) document.getElementById(hintId).innerHTML = '&nbsp;';
            renderDropdownEmpresas(dropdownId, this.value, onSelect);
        });
        input.addEventListener('focus', function () {
            renderDropdownEmpresas(dropdownId, this.value, onSelect);
        });
        document.addEventListener('click', function (ev) {
            if (!dd.contains(ev.target) && ev.target !== input) dd.style.display = 'none';
        });
    }

    async function cargarCatalogo() {
        try {
            var r = await fetch('/Crm/Licencias/api/catalogo?soloActivos=true');
            var d = await r.json();
            if (d.ok) {
                catalogoCache = d.productos || [];
                var sel = document.getElementById('lProductoCat');
                sel.innerHTML = '<option value="""">— Configurar manual —</option>'
                    + catalogoCache.map(p => `<option value=""${p.idProducto}"">${esc(p.nombre)} (${esc(p.codigo)})</option>`).join('');
            }
        } catch { /* silent */ }
    }

    document.getElementById('lProductoCat').addEventListener('change', function () {
        var p = catalogoCache.find(x => x.idProducto == this.value);
        if (!p) return;
        function setIfEmpty(id, value) { var el = document.getElementById(id); if (el && (!el.value || el.value === '') && value) el.value = value; }
        setIfEmpty('lProducto', p.nombre);
        setIfEmpty('lUsuarios', p.usuariosDefault);
        setIfEmpty('lTipo', p.tipoLicenciaDefault);
        setIfEmpty('lCosto', p.costoMensualDefault);
        setIfEmpty('lCiclo', p.cicloDefault);
        // EsSuscripcion del catálogo → checkbox (solo si todavía está sin marcar)
        if (p.esSuscripcionDefault && !document.getElementById('lSuscripcion').checked) {
            document.getElementById('lSuscripcion').checked = true;
        }
        var adq = document.getElementById('lAdq'); var venc = document.getElementById('lVence');
        if (!adq.value) {
            var hoy = new Date();
            adq.value = hoy.toISOString().substring(0,10);
            if (!venc.value && p.vigenciaMeses) {
                var v = new Date(hoy.getFullYear(), hoy.getMonth() + p.vigenciaMeses, hoy.getDate());
                venc.value = v.toISOString().substring(0,10);
            }
        }
    });

    document.getElementById('fBuscar').addEventListener('input', function () { busqueda = this.value; render(); });

    window.togglePorVencer = function () {
        filtroPorVencer = !filtroPorVencer;
        var btn = document.getElementById('btnPorVencer');
        if (filtroPorVencer) btn.classList.replace('btn-outline-warning', 'btn-warning');
        else btn.classList.replace('btn-warning', 'btn-outline-warning');
        render();
    };

    function limpiar() {
        ['lId','lProducto','lSerie','lVersion','lAlias','lTipo','lInstalacion','lAgente','lAdq','lVence','lCosto','lCiclo','lValorRen','lNotas','lIdEmpresa','lEmpresaTexto'].forEach(id => document.getElementById(id).value = '');
        document.getElementById('lUsuarios').value = 1;
        document.getElementById('lEstatus').value = 'VIGENTE';
        document.getElementById('lProductoCat').value = '';
        document.getElementById('lSuscripcion').checked = false;
        document.getElementById('lEmpresaHint').innerHTML = '&nbsp;';
        document.getElementById('lEmpresaDropdown').style.display = 'none';
        document.getElementById('lError').classList.add('d-none');
        document.getElementById('modalLicTitulo').textContent = 'Nueva licencia';
        document.getElementById('btnGuardarLicTxt').textContent = 'Crear licencia';
    }

    async function editar(id) {
        limpiar();
        try {
            var r = await fetch('/Crm/Licencias/api/' + id);
            var d = await r.json();
            if (!d.ok) throw new Error();
            var l = d.licencia;
            document.getElementById('lId').value = l.idLicencia;
            document.getElementById('lIdEmpresa').value = l.idEmpresa || '';
            document.getElementById('lEmpresaTexto').value = l.empresaRazon || (l.idEmpresa ? 'Empresa #'+l.idEmpresa : '');
            if (l.empresaRfc) document.getElementById('lEmpresaHint').innerHTML = '<i class=""bi bi-check-circle text-success me-1""></i>'+esc(l.empresaRfc);
            document.getElementById('lProductoCat').value = l.idProductoCatalogo || '';
            document.getElementById('lProducto').value = l.producto || '';
            document.getElementById('lSerie').value = l.numeroSerie || '';
            document.getElementById('lVersion').value = l.version || '';
            document.getElementById('lAlias').value = l.alias || '';
            document.getElementById('lTipo').value = l.tipoLicencia || '';
            document.getElementById('lInstalacion').value = l.instalacion || '';
            document.getElementById('lUsuarios').value = l.usuarios || 1;
            document.getElementById('lAgente').value = l.agenteAsignado || '';
            document.getElementById('lAdq').value = l.fechaAdquisicion ? l.fechaAdquisicion.substring(0,10) : '';
            document.getElementById('lVence').value = l.fechaVencimiento ? l.fechaVencimiento.substring(0,10) : '';
            document.getElementById('lCosto').value = l.costoMensual != null ? l.costoMensual : '';
            document.getElementById('lCiclo').value = l.cicloFacturacion || '';
            document.getElementById('lValorRen').value = l.valorRenovacionEstimado != null ? l.valorRenovacionEstimado : '';
            document.getElementById('lSuscripcion').checked = !!l.esSuscripcion;
            document.getElementById('lEstatus').value = l.estatus || 'VIGENTE';
            document.getElementById('lNotas').value = l.notas || '';
            document.getElementById('modalLicTitulo').textContent = 'Editar licencia';
            document.getElementById('btnGuardarLicTxt').textContent = 'Guardar cambios';
            modal.show();
        } catch { alert('No se pudo cargar.'); }
    }

    document.getElementById('btnNueva').addEventListener('click', () => { limpiar(); modal.show(); });

    document.getElementById('btnGuardarLic').addEventListener('click', async function () {
        var err = document.getElementById('lError'); err.classList.add('d-none');
        var prod = document.getElementById('lProducto').value.trim();
        if (!prod) { err.textContent = 'Producto requerido.'; err.classList.remove('d-none'); return; }
        this.disabled = true;
        try {
            var idTxt = document.getElementById('lId').value;
            var idEmpStr = document.getElementById('lIdEmpresa').value;
            var idCatStr = document.getElementById('lProductoCat').value;
            var costoStr = document.getElementById('lCosto').value;
            var valorRenStr = document.getElementById('lValorRen').value;
            var body = {
                idLicencia: idTxt ? parseInt(idTxt, 10) : null,
                idEmpresa: idEmpStr ? parseInt(idEmpStr, 10) : null,
                idProductoCatalogo: idCatStr ? parseInt(idCatStr, 10) : null,
                producto: prod,
                numeroSerie: document.getElementById('lSerie').value || null,
                version: document.getElementById('lVersion').value || null,
                alias: document.getElementById('lAlias').value || null,
                tipoLicencia: document.getElementById('lTipo').value || null,
                instalacion: document.getElementById('lInstalacion').value || null,
                usuarios: parseInt(document.getElementById('lUsuarios').value, 10) || 1,
                agenteAsignado: document.getElementById('lAgente').value || null,
                fechaAdquisicion: document.getElementById('lAdq').value || null,
                fechaVencimiento: document.getElementById('lVence').value || null,
                costoMensual: costoStr ? parseFloat(costoStr) : null,
                cicloFacturacion: document.getElementById('lCiclo').value || null,
                valorRenovacionEstimado: valorRenStr ? parseFloat(valorRenStr) : null,
                esSuscripcion: document.getElementById('lSuscripcion').checked,
                estatus: document.getElementById('lEstatus').value,
                notas: document.getElementById('lNotas').value || null
            };
            var r = await fetch('/Crm/Licencias/api/guardar', {
                method:'POST', headers:{'Content-Type':'application/json','RequestVerificationToken':token}, body: JSON.stringify(body)
            });
            var d = await r.json();
            if (!d.ok) throw new Error(d.error || 'Error');
            modal.hide(); cargar();
        } catch (e) { err.textContent = e.message; err.classList.remove('d-none'); }
        finally { this.disabled = false; }
    });

    window.abrirRenovar = function (id) {
        document.getElementById('rlId').value = id;
        document.getElementById('rlMeses').value = 12;
        document.getElementById('rlCosto').value = '';
        document.getElementById('rlNotas').value = '';
        modalRn.show();
    };
    window.confirmarRenovacion = async function () {
        var id = document.getElementById('rlId').value;
        var meses = parseInt(document.getElementById('rlMeses').value, 10) || 12;
        var costo = parseFloat(document.getElementById('rlCosto').value);
        var notas = document.getElementById('rlNotas').value;
        if (!confirm(`¿Renovar licencia ${meses} meses?`)) return;
        try {
            var r = await fetch(`/Crm/Licencias/api/${id}/renovar`, {
                method:'POST', headers:{'Content-Type':'application/json','RequestVerificationToken':token},
                body: JSON.stringify({ mesesExtras: meses, costoRenovacion: isNaN(costo)?null:costo, notas })
            });
            var d = await r.json();
            if (!d.ok) throw new Error(d.error || 'Error');
            modalRn.hide(); cargar();
        } catch (e) { alert('Error: ' + e.message); }
    };

    window.abrirTransferir = function (id, empresaActual) {
        document.getElementById('trId').value = id;
        document.getElementById('trEmpresaActual').value = empresaActual || '';
        document.getElementById('trEmpresaTexto').value = '';
        document.getElementById('trIdEmpresa').value = '';
        document.getElementById('trMotivo').value = '';
        document.getElementById('trError').classList.add('d-none');
        document.getElementById('trEmpresaDropdown').style.display = 'none';
        modalTr.show();
    };
    window.confirmarTransferencia = async function () {
        var err = document.getElementById('trError');
        err.classList.add('d-none');
        var id = document.getElementById('trId').value;
        var idDest = parseInt(document.getElementById('trIdEmpresa').value, 10);
        var motivo = document.getElementById('trMotivo').value;
        if (!idDest) { err.textContent = 'Selecciona la empresa destino del dropdown.'; err.classList.remove('d-none'); return; }
        try {
            var r = await fetch(`/Crm/Licencias/api/${id}/transferir`, {
                method:'POST', headers:{'Content-Type':'application/json','RequestVerificationToken':token},
                body: JSON.stringify({ idEmpresaDestino: idDest, motivo })
            });
            var d = await r.json();
            if (!d.ok) { err.textContent = d.error || 'Error'; err.classList.remove('d-none'); return; }
            modalTr.hide(); cargar();
        } catch (e) { err.textContent = e.message; err.classList.remove('d-none'); }
    };

    window.cambiarEstatus = async function (id, nuevoEstatus) {
        var verbos = {'SUSPENDIDA':'suspender','VIGENTE':'reactivar','VENCIDA':'marcar como vencida','CANCELADA':'cancelar'};
        var verbo = verbos[nuevoEstatus] || ('cambiar a ' + nuevoEstatus);
        if (!confirm('¿Confirmas ' + verbo + ' esta licencia?')) return;
        var motivo = '';
        if (nuevoEstatus === 'SUSPENDIDA' || nuevoEstatus === 'CANCELADA') motivo = prompt('Motivo (opcional):') || '';
        try {
            var r = await fetch(`/Crm/Licencias/api/${id}/estatus`, {
                method:'POST', headers:{'Content-Type':'application/json','RequestVerificationToken':token},
                body: JSON.stringify({ nuevoEstatus, motivo })
            });
            var d = await r.json();
            if (!d.ok) throw new Error(d.error || 'Error');
            cargar();
        } catch (e) { alert('Error: ' + e.message); }
    };

    window.eliminar = async function (id) {
        if (!confirm('¿Eliminar esta licencia? Esta acción no se puede deshacer.')) return;
        try {
            await fetch(`/Crm/Licencias/api/${id}/eliminar`, { method:'POST', headers:{'RequestVerificationToken':token} });
            cargar();
        } catch (e) { alert('Error: ' + e.message); }
    };

    window.exportar = function () {
        var rows = aplicarFiltros();
        var hdr = ['IdLicencia','Empresa','RFC','Producto','Serie','Tipo','Usuarios','Adquisicion','Vencimiento','Estatus','Renovaciones'];
        var lines = [hdr.join(',')];
        for (var l of rows) {
            var cells = [
                l.idLicencia,
                '""'+(l.empresaRazon||'').replace(/""/g,'""""')+'""',
                l.empresaRfc||'',
                '""'+(l.producto||'').replace(/""/g,'""""')+'""',
                l.numeroSerie||'',
                l.tipoLicencia||'',
                l.usuarios||1,
                l.fechaAdquisicion?l.fechaAdquisicion.substring(0,10):'',
                l.fechaVencimiento?l.fechaVencimiento.substring(0,10):'',
                estatusCalculado(l),
                l.renovaciones||0
            ];
            lines.push(cells.join(','));
        }
        var blob = new Blob(['\uFEFF' + lines.join('\n')], { type:'text/csv;charset=utf-8' });
        var a = document.createElement('a');
        a.href = URL.createObjectURL(blob);
        a.download = 'licencias-' + new Date().toISOString().slice(0,10) + '.csv';
        a.click();
    };

    bindEmpresaAutocomplete('lEmpresaTexto', 'lEmpresaDropdown', 'lEmpresaHint', 'lIdEmpresa');
    bindEmpresaAutocomplete('trEmpresaTexto', 'trEmpresaDropdown', null, 'trIdEmpresa');

    cargar();
    cargarEmpresas();
    cargarCatalogo();
});
</script>
");
        }
        #pragma warning restore 1998
        /// <summary>
        /// Set by the view activator from dependency injection after construction, as are the other
        /// RazorInject properties below; default! only satisfies nullable analysis until then.
        /// Provides model expressions for helpers that bind to model properties.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        /// <summary>
        /// Injected URL helper for building route-based links from this page.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        /// <summary>
        /// Injected helper for invoking view components from the page.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        /// <summary>
        /// Injected helper that serializes values to JSON for embedding in the page.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        /// <summary>
        /// The HTML helper whose AntiForgeryToken call writes the token input that the script's
        /// POST requests depend on. It is typed over dynamic to match the page's model type.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
