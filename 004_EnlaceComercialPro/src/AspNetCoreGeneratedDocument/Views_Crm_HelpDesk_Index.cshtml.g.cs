#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_Crm_HelpDesk_Index), @"mvc.1.0.view", @"/Views/Crm/HelpDesk/Index.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line default
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Builder;
    using Microsoft.AspNetCore.Hosting;
    using Microsoft.AspNetCore.Http;
    using Microsoft.AspNetCore.Http.HttpResults;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Razor;
    using Microsoft.AspNetCore.Routing;
    using Microsoft.AspNetCore.Mvc.Razor;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    #line hidden
    #nullable restore
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Crm/HelpDesk/Index.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_Crm_HelpDesk_Index : Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        public override async System.Threading.Tasks.Task ExecuteAsync()
        {
            
            #nullable restore
  
    Layout = "~/Views/Shared/_Layout.cshtml";

#line default
#line hidden
            WriteLiteral("\n<style>\n    .hd-filter-pill { border-radius: 999px; padding: 6px 16px; font-size: 0.85rem; font-weight: 500; border: 1.5px solid transparent; background: transparent; cursor: pointer; transition: all .15s; }\n    .hd-filter-pill:hover { background: #f1f5f9; }\n    .hd-filter-pill.active { color: #fff; }\n    .hd-filter-pill.f-todos { border-color: #1e293b; color: #1e293b; }\n    .hd-filter-pill.f-todos.active { background: #1e293b; color: #fff; }\n    .hd-filter-pill.f-nuevos { border-color: #3b82f6; color: #3b82f6; }\n    .hd-filter-pill.f-nuevos.active { background: #3b82f6; color: #fff; }\n    .hd-filter-pill.f-proceso { border-color: #f59e0b; color: #b45309; }\n    .hd-filter-pill.f-proceso.active { background: #f59e0b; color: #fff; }\n    .hd-filter-pill.f-cerrados { border-color: #10b981; color: #047857; }\n    .hd-filter-pill.f-cerrados.active { background: #10b981; color: #fff; }\n    .hd-filter-pill.f-n1 { border-color: #06b6d4; color: #0891b2; }\n    .hd-filter-pill.f-n1.active { background: #06b6d4; color: #fff; }\n    .hd-filter-pil" +
                "l.f-n2 { border-color: #3b82f6; color: #2563eb; }\n    .hd-filter-pill.f-n2.active { background: #3b82f6; color: #fff; }\n    .hd-filter-pill.f-n3 { border-color: #f59e0b; color: #b45309; }\n    .hd-filter-pill.f-n3.active { background: #f59e0b; color: #fff; }\n    .hd-filter-pill.f-n4 { border-color: #ef4444; color: #b91c1c; }\n    .hd-filter-pill.f-n4.active { background: #ef4444; color: #fff; }\n    .hd-nivel-pill { display: inline-flex; align-items: center; padding: 4px 10px; border-radius: 999px; font-size: 0.75rem; font-weight: 700; color: #fff; }\n    .hd-nivel-pill.n1 { background: #06b6d4; }\n    .hd-nivel-pill.n2 { background: #3b82f6; }\n    .hd-nivel-pill.n3 { background: #f59e0b; }\n    .hd-nivel-pill.n4 { background: #ef4444; }\n    .hd-prio-pill { display: inline-block; padding: 4px 12px; border-radius: 999px; font-size: 0.7rem; font-weight: 700; }\n    .hd-prio-pill.alta { background: #fde68a; color: #92400e; }\n    .hd-prio-pill.media { background: #fef3c7; color: #92400e; }\n    .h" +
                "d-prio-pill.baja { background: #d1fae5; color: #065f46; }\n    .hd-prio-pill.critica { background: #fee2e2; color: #991b1b; }\n    .hd-est-pill { display: inline-flex; align-items: center; gap: 6px; padding: 4px 12px; border-radius: 999px; font-size: 0.7rem; font-weight: 600; background: #f1f5f9; color: #475569; }\n    .hd-est-pill::before { content: \'\'; width: 6px; height: 6px; border-radius: 50%; background: currentColor; }\n    .hd-est-pill.nuevo { color: #475569; }\n    .hd-est-pill.proceso { color: #2563eb; background: #dbeafe; }\n    .hd-est-pill.resuelto { color: #047857; background: #d1fae5; }\n    .hd-table th { color: #64748b; font-weight: 600; font-size: 0.78rem; letter-spacing: 0.4px; }\n    .hd-id { font-weight: 600; color: #334155; }\n</style>\n\n<div class=\"container-fluid py-4\" style=\"max-width:1400px\">\n    <div class=\"d-flex justify-content-between align-items-center mb-3\">\n        <div>\n            <h2 class=\"mb-1\" style=\"font-weight:700; color:#0f172a;\">Centro de Soporte (Help Desk)</h2>\n            <" +
                "p class=\"text-muted mb-0\" style=\"font-size:0.9rem;\">Gestiona tickets y asiste a tus clientes al instante.</p>\n        </div>\n        <div class=\"d-flex gap-2\">\n            <button class=\"btn btn-outline-primary\" id=\"btnSyncNube\" type=\"button\" disabled title=\"Próximamente\">\n                <i class=\"bi bi-cloud-download me-1\"></i>Sincronizar Tickets Nube\n            </button>\n            <button class=\"btn btn-primary\" id=\"btnNuevoTicket\">\n                <i class=\"bi bi-plus me-1\"></i>Nuevo Ticket\n            </button>\n        </div>\n    </div>\n\n");
#nullable restore
     if (ViewBag.BdConectada != true) {

#line default
#line hidden
#nullable disable
            WriteLiteral("        <div class=\"alert alert-warning\">\n            <strong>BD <code>");
#nullable restore
                        Write(ViewBag.BdNombre);

#line default
#line hidden
#nullable disable
            WriteLiteral("</code> no responde.</strong>\n            <details class=\"mt-2\"><summary class=\"small\">Detalle</summary><pre class=\"small mt-2 mb-0\">");
#nullable restore
                                                                          Write(ViewBag.ErrorBd);

#line default
#line hidden
#nullable disable
            WriteLiteral("</pre></details>\n        </div>\n");
#nullable restore
    }

#line default
#line hidden
#nullable disable
            WriteLiteral("\n    <!-- ─── Filtros por estado ─── -->\n    <div class=\"d-flex gap-2 mb-2 flex-wrap\">\n        <button type=\"button\" class=\"hd-filter-pill f-todos active\" data-estado-pill=\"\">Todos</button>\n        <button type=\"button\" class=\"hd-filter-pill f-nuevos\" data-estado-pill=\"NUEVO\">Nuevos</button>\n        <button type=\"button\" class=\"hd-filter-pill f-proceso\" data-estado-pill=\"EN_PROCESO\">En Proceso</button>\n        <button type=\"button\" class=\"hd-filter-pill f-cerrados\" data-estado-pill=\"CERRADO\">Cerrados</button>\n    </div>\n\n    <!-- ─── Filtros por nivel ─── -->\n    <div class=\"d-flex gap-2 mb-3 align-items-center flex-wrap\">\n        <span class=\"small text-muted me-1\">Nivel:</span>\n        <button type=\"button\" class=\"hd-filter-pill f-todos active\" data-nivel-pill=\"0\">Todos</button>\n        <button type=\"button\" class=\"hd-filter-pill f-n1\" data-nivel-pill=\"1\">N1</button>\n        <button type=\"button\" class=\"hd-filter-pill f-n2\" data-nivel-pill=\"2\">N2</button>\n        <button type=\"button\" class=\"hd-filter-pill ");
            WriteLiteral("f-n3\" data-nivel-pill=\"3\">N3</button>\n        <button type=\"button\" class=\"hd-filter-pill f-n4\" data-nivel-pill=\"4\">N4</button>\n\n        <input type=\"text\" class=\"form-control form-control-sm ms-auto\" id=\"fTexto\" placeholder=\"🔍 Buscar título, cliente, empresa...\" style=\"max-width:280px\">\n        <button class=\"btn btn-sm btn-outline-secondary\" id=\"btnRefrescar\" title=\"Refrescar\">\n            <i class=\"bi bi-arrow-clockwise\"></i>\n        </button>\n    </div>\n\n    <select id=\"fEstado\" class=\"d-none\"><option value=\"\" selected></option></select>\n    <select id=\"fPrioridad\" class=\"d-none\"><option value=\"\" selected></option></select>\n    <select id=\"fAsignado\" class=\"d-none\"><option value=\"\" selected></option></select>\n    <input type=\"hidden\" id=\"fNivel\" value=\"0\">\n\n    <!-- ─── Tabla ─── -->\n    <div class=\"card shadow-sm border-0\" style=\"border-radius:12px; overflow:hidden;\">\n        <div class=\"table-responsive\" style=\"min-height: 200px;\">\n            <table class=\"" +
                "table table-hover hd-table mb-0\" style=\"font-size:0.9rem;\">\n                <thead style=\"background:#f8fafc;\">\n                    <tr>\n                        <th class=\"border-0 py-3 ps-4\">TICKET</th>\n                        <th class=\"border-0 py-3\">PROSPECTO / EMPRESA</th>\n                        <th class=\"border-0 py-3\">ASUNTO</th>\n                        <th class=\"border-0 py-3 text-center\">NIVEL</th>\n                        <th class=\"border-0 py-3 text-center\">PRIORIDAD</th>\n                        <th class=\"border-0 py-3 text-center\">ESTATUS</th>\n                        <th class=\"border-0 py-3 pe-4 text-end\">ACCIONES</th>\n                    </tr>\n                </thead>\n                <tbody id=\"tblTickets\">\n                    <tr><td colspan=\"7\" class=\"text-center text-muted py-4\">\n                        <span class=\"spinner-border spinner-border-sm me-2\"></span>Cargando…\n                    </td></tr>\n                </tbody>\n            " +
                "</table>\n        </div>\n    </div>\n</div>\n\n<!-- ─── Modal: Nuevo Ticket ─── -->\n<div class=\"modal fade\" id=\"modalNuevoTicket\" tabindex=\"-1\" aria-hidden=\"true\">\n    <div class=\"modal-dialog modal-lg\">\n        <div class=\"modal-content\">\n            <div class=\"modal-header\">\n                <h5 class=\"modal-title\"><i class=\"bi bi-plus-circle text-primary me-2\"></i>Nuevo Ticket</h5>\n                <button type=\"button\" class=\"btn-close\" data-bs-dismiss=\"modal\"></button>\n            </div>\n            <div class=\"modal-body\">\n                <form id=\"formNuevoTicket\">\n                    <div class=\"mb-3\">\n                        <label class=\"form-label\">Cliente / Prospecto *</label>\n                        <ul class=\"nav nav-pills nav-pills-sm mb-2\" id=\"ntSourceTabs\">\n                            <li class=\"nav-item\"><button type=\"button\" class=\"nav-link active\" data-src=\"lorlerel\">Clientes BriteVex</button></li>\n       " +
                "                     <li class=\"nav-item\"><button type=\"button\" class=\"nav-link\" data-src=\"crm\">Prospectos CRM</button></li>\n                        </ul>\n                        <input type=\"text\" class=\"form-control\" id=\"ntBuscarProspecto\" placeholder=\"Escribe nombre, RFC o empresa…\" autocomplete=\"off\">\n                        <input type=\"hidden\" id=\"ntIdProspecto\">\n                        <input type=\"hidden\" id=\"ntSourceType\" value=\"lorlerel\">\n                        <div id=\"ntResultados\" class=\"list-group mt-1\" style=\"max-height:240px;overflow:auto;display:none\"></div>\n                        <div id=\"ntProspectoSeleccionado\" class=\"form-text mt-1\"></div>\n                    </div>\n                    <div class=\"mb-3\">\n                        <label class=\"form-label\">Título *</label>\n                        <input type=\"text\" class=\"form-control\" id=\"ntTitulo\" maxlength=\"250\" required>\n                    </div>\n                    <div class=\"mb-3\">\n                        <label class=\"form-label\">Desc" +
                "ripción *</label>\n                        <textarea class=\"form-control\" id=\"ntDescripcion\" rows=\"4\" required></textarea>\n                    </div>\n                    <div class=\"row g-2\">\n                        <div class=\"col-md-6\">\n                            <label class=\"form-label\">Prioridad</label>\n                            <select class=\"form-select\" id=\"ntPrioridad\">\n                                <option value=\"CRITICA\">Crítica (4h)</option>\n                                <option value=\"ALTA\">Alta (12h)</option>\n                                <option value=\"MEDIA\" selected>Media (48h)</option>\n                                <option value=\"BAJA\">Baja (5 días)</option>\n                            </select>\n                        </div>\n                        <div class=\"col-md-6\">\n                            <label class=\"form-label\">Asignar a (opcional)</label>\n                            <input type=\"text\" class=\"form-control\" id=\"ntAsignadoA\" placeholder=\"usuario\">\n                        </div>\n  " +
                "                      <div class=\"col-md-6\">\n                            <label class=\"form-label\">Producto / Módulo</label>\n                            <input type=\"text\" class=\"form-control\" id=\"ntProducto\" placeholder=\"ej. BriteVex Facturación, Inventarios…\" maxlength=\"100\">\n                        </div>\n                        <div class=\"col-md-6\">\n                            <label class=\"form-label\">Zona / Sucursal</label>\n                            <input type=\"text\" class=\"form-control\" id=\"ntZona\" placeholder=\"ej. Monterrey, Sucursal Norte…\" maxlength=\"100\">\n                        </div>\n                        <div class=\"col-12\">\n                            <label class=\"form-label\">Link de soporte remoto (opcional)</label>\n                            <input type=\"url\" class=\"form-control\" id=\"ntLink\" placeholder=\"https://anydesk.com/… / TeamViewer / Meet\" maxlength=\"500\">\n                        </div>\n                    </div>\n                </form>\n    " +
                "            <div id=\"ntError\" class=\"alert alert-danger mt-3 d-none\"></div>\n            </div>\n            <div class=\"modal-footer\">\n                <button type=\"button\" class=\"btn btn-secondary\" data-bs-dismiss=\"modal\">Cancelar</button>\n                <button type=\"button\" class=\"btn btn-primary\" id=\"ntBtnCrear\">\n                    <i class=\"bi bi-check-lg me-1\"></i>Crear Ticket\n                </button>\n            </div>\n        </div>\n    </div>\n</div>\n\n");
            DefineSection("Scripts", async() => {
                WriteLiteral(@"

<script>
(function () {
    var esc = s => String(s == null ? '' : s).replace(/[&<>""']/g, c =>
        ({'&':'&amp;','<':'&lt;','>':'&gt;','""':'&quot;',""'"":'&#39;'}[c]));

    function fmtFecha(d) {
        if (!d) return '—';
        try { return new Date(d).toLocaleString('es-MX', { dateStyle: 'short', timeStyle: 'short' }); }
        catch { return d; }
    }

    function pillPrioridad(p) {
        var cls = { 'CRITICA': 'critica', 'ALTA': 'alta', 'MEDIA': 'media', 'BAJA': 'baja' }[p] || 'media';
        return '<span class=""hd-prio-pill ' + cls + '"">' + esc(p) + '</span>';
    }

    function pillEstado(e) {
        if (e === 'CERRADO' || e === 'CANCELADO' || e === 'RESUELTO') return '<span class=""hd-est-pill resuelto"">' + esc(e) + '</span>';
        if (e === 'EN_PROCESO' || e === 'EN_PROGRESO') return '<span class=""hd-est-pill proceso"">EN_PROGRESO</span>';
        return '<span class=""hd-est-pill nuevo"">' + esc(e) + '</span>';
    }

    function pillNivel(n, nivelInicial) {
        n = n || 1;
        var html = '<span class=""hd-nivel-pill n' + n + '"">N' + n + '</span>';
        // Si el nivel actual es > inicial, mostrar flecha de escalación
        if (nivelInicial && n > nivelInicial) {
            html += ' <span class=""text-danger small fw-bold ms-1"">↑' + (n - nivelInicial) + '</span>';
        }
        return html;
    }

    function badgeSla(d, estado) {
        if (!d) return '<span class=""text-muted small"">—</span>';
        if (estado === 'CERRADO' || estado === 'CANCELADO') return '<span class=""text-muted small"">cerrado</span>';
        var due = new Date(d), now = new Date();
        var diffMin = Math.floor((due - now) / 60000);
        if (diffMin < 0) return '<span class=""badge bg-danger"" title=""' + esc(fmtFecha(d)) + '""><i class=""bi bi-exclamation-triangle""></i> vencido</span>';
        if (diffMin < 60) return '<span class=""badge bg-warning text-dark"" title=""' + esc(fmtFecha(d)) + '"">' + diffMin + ' min</span>';
        var h = Math.floor(diffMin / 60);
        if (h < 24) return '<span class=""badge bg-info text-dark"" title=""' + esc(fmtFecha(d)) + '"">' + h + ' h</span>';
        return '<span class=""badge bg-secondary"" title=""' + esc(fmtFecha(d)) + '"">' + Math.floor(h/24) + ' d</span>';
    }

    var debounce;
    function cargar() {
        clearTimeout(debounce);
        debounce = setTimeout(_cargar, 150);
    }

    async function _cargar() {
        var qs = new URLSearchParams({
            estado: document.getElementById('fEstado').value,
            prioridad: document.getElementById('fPrioridad').value,
            asignado: document.getElementById('fAsignado').value,
            q: document.getElementById('fTexto').value
        });
        var nivelFiltro = parseInt(document.getElementById('fNivel').value, 10) || 0;
        var tbody = document.getElementById('tblTickets');
        tbody.innerHTML = '<tr><td colspan=""7"" class=""text-center text-muted py-4""><span class=""spinner-border spinner-border-sm me-2""></span>Cargando…</td></tr>';

        try {
            var r = await fetch('/Crm/HelpDesk/api/listar?' + qs.toString());
            var d = await r.json();
            if (!d.ok) throw new Error(d.error || 'Error desconocido');

            var rows = d.rows;
            if (nivelFiltro > 0) rows = rows.filter(t => (t.nivel || 1) === nivelFiltro);

            if (!rows.length) {
                tbody.innerHTML = '<tr><td colspan=""7"" class=""text-center text-muted py-4"">Sin tickets que coincidan con el filtro.</td></tr>';
                return;
            }

            tbody.innerHTML = rows.map(t => `
                <tr>
                    <td class=""ps-4 hd-id"">#TK-${t.idTicket}</td>
                    <td>
                        <div class=""fw-semibold"" style=""color:#0f172a"">${esc(t.prospectoNombre || '—')}</div>
                        <div class=""small text-muted"">${esc(t.prospectoEmpresa || '')}</div>
                    </td>
                    <td>${esc(t.titulo)}</td>
                    <td class=""text-center"">${pillNivel(t.nivel, t.nivelInicial)}</td>
                    <td class=""text-center"">${pillPrioridad(t.prioridad)}</td>
                    <td class=""text-center"">${pillEstado(t.estado)}</td>
                    <td class=""pe-4 text-end"">
                        <button type=""button"" class=""btn btn-sm btn-link btn-ver-ticket text-primary fw-semibold""
                                data-id=""${t.idTicket}"" title=""Abrir ticket"">Ver</button>
                    </td>
                </tr>
            `).join('');

            // Wire-up del botón ""Ver"". Si estamos dentro del TabManager parent,
            // abrir Detalle como tab nuevo (no navegar el iframe actual — eso
            // ensucia el history y el browser-back saca al usuario al dashboard).
            var enIframe = window.self !== window.top;
            var tabMgr = (enIframe && window.parent && window.parent.TabManager) ? window.parent.TabManager : null;
            tbody.querySelectorAll('.btn-ver-ticket').forEach(btn => {
                btn.addEventListener('click', function () {
                    var id = this.dataset.id;
                    if (!id) return;
                    var url = '/Crm/HelpDesk/detalle/' + id;
                    if (tabMgr) {
                        var tabId = 'tab-' + btoa(url).replace(/[^a-zA-Z0-9]/g, '');
                        tabMgr.openTab(tabId, url, 'Ticket #' + id, '<i class=""bi bi-ticket-detailed""></i>');
                    } else {
                        window.location.assign(url);
                    }
                });
            });
        } catch (e) {
            tbody.innerHTML = '<tr><td colspan=""9"" class=""text-center text-danger py-4"">Error: ' + esc(e.message) + '</td></tr>';
        }
    }

    document.getElementById('fTexto').addEventListener('input', cargar);
    document.getElementById('btnRefrescar').addEventListener('click', cargar);

    // Pills de filtro por estado
    document.querySelectorAll('[data-estado-pill]').forEach(p => {
        p.addEventListener('click', function () {
            document.querySelectorAll('[data-estado-pill]').forEach(x => x.classList.remove('active'));
            this.classList.add('active');
            var selEstado = document.getElementById('fEstado');
            if (![...selEstado.options].some(o => o.value === this.dataset.estadoPill)) selEstado.add(new Option('', this.dataset.estadoPill));
            selEstado.value = this.dataset.estadoPill;
            cargar();
        });
    });
    // Pills de filtro por nivel
    document.querySelectorAll('[data-nivel-pill]').forEach(p => {
        p.addEventListener('click', function () {
            document.querySelectorAll('[data-nivel-pill]').forEach(x => x.classList.remove('active'));
            this.classList.add('active');
            document.getElementById('fNivel').value = this.dataset.nivelPill;
            cargar();
        });
    });
    // ─── Modal Nuevo Ticket ────────────────────────────────────────
    var modalNuevo = new bootstrap.Modal(document.getElementById('modalNuevoTicket'));

    document.getElementById('btnNuevoTicket').addEventListener('click', function () {
        document.getElementById('formNuevoTicket').reset();
        document.getElementById('ntIdProspecto').value = '';
        document.getElementById('ntProspectoSeleccionado').textContent = '';
        document.getElementById('ntResultados').style.display = 'none';
        document.getElementById('ntError').classList.add('d-none');
        modalNuevo.show();
    });

    // Toggle BriteVex vs CRM
    document.querySelectorAll('#ntSourceTabs [data-src]').forEach(b => {
        b.addEventListener('click', function () {
            document.querySelectorAll('#ntSourceTabs [data-src]').forEach(x => x.classList.remove('active'));
            this.classList.add('active');
            document.getElementById('ntSourceType').value = this.dataset.src;
            document.getElementById('ntBuscarProspecto').value = '';
            document.getElementById('ntIdProspecto').value = '';
            document.getElementById('ntProspectoSeleccionado').textContent = '';
            document.getElementById('ntResultados').style.display = 'none';
            document.getElementById('ntBuscarProspecto').focus();
        });
    });

    var debProsp;
    document.getElementById('ntBuscarProspecto').addEventListener('input', function () {
        clearTimeout(debProsp);
        var q = this.value.trim();
        var box = document.getElementById('ntResultados');
        if (!q) { box.style.display = 'none'; return; }
        // Spinner inmediato
        box.innerHTML = '<div class=""list-group-item small text-muted""><span class=""spinner-border spinner-border-sm me-2""></span>Buscando en ' + (document.getElementById('ntSourceType').value === 'lorlerel' ? 'BriteVex (SDK)' : 'Prospectos CRM') + '...</div>';
        box.style.display = '';
        debProsp = setTimeout(async () => {
            var src = document.getElementById('ntSourceType').value;
            var url = src === 'lorlerel'
                ? '/Crm/HelpDesk/api/clientes-lorlerel?q=' + encodeURIComponent(q)
                : '/Crm/HelpDesk/api/prospectos?q=' + encodeURIComponent(q);
            try {
                var r = await fetch(url);
                var d = {};
                try { d = await r.json(); } catch { d = { ok: false, error: 'Respuesta no JSON (status ' + r.status + ')' }; }
                if (!r.ok || !d.ok) {
                    box.innerHTML = '<div class=""list-group-item text-danger small"">' +
                        '<strong>Error ' + r.status + ':</strong> ' + esc(d.error || 'No se pudo consultar ' + (src === 'lorlerel' ? 'BriteVex' : 'Prospectos')) +
                        '<div class=""text-muted mt-1"">' +
                        (src === 'lorlerel'
                            ? 'Posibles causas: BriteVex no conectado, empresa SDK no seleccionada, o tabla vwLBSCustomerList no existe en esta BD.'
                            : 'BD EnlaceCRM no responde.') +
                        '</div></div>';
                    return;
                }
                if (!d.rows || !d.rows.length) {
                    box.innerHTML = '<div class=""list-group-item text-muted small"">Sin resultados para ""' + esc(q) + '"" en ' + (src === 'lorlerel' ? 'BriteVex' : 'Prospectos CRM') + '.</div>';
                    return;
                }
                if (src === 'lorlerel') {
                    box.innerHTML = d.rows.map(c => {
                        var badge = c.estaBloqueado
                            ? '<span class=""badge bg-danger"">BLOQUEADO</span>'
                            : (c.yaEsProspecto
                                ? '<span class=""badge bg-success"">vinculado</span>'
                                : '<span class=""badge bg-info"">SDK BriteVex</span>');
                        var tipo = c.companyTypeName ? '<span class=""badge bg-light text-dark border me-1"">'+esc(c.companyTypeName)+'</span>' : '';
                        return `
                        <button type=""button"" class=""list-group-item list-group-item-action${c.estaBloqueado ? ' opacity-50' : ''}""
                                data-src=""lorlerel""
                                data-be=""${c.businessEntityID}""
                                data-id-prospecto=""${c.idProspectoExistente || ''}""
                                data-bloqueado=""${c.estaBloqueado ? '1' : '0'}""
                                data-label=""${esc(c.nombre)} — ${esc(c.rfc || '')}"">
                            <div class=""d-flex justify-content-between align-items-start"">
                                <div class=""me-2""><strong>${esc(c.nombre)}</strong> ${tipo}</div>
                                ${badge}
                            </div>
                            <small class=""text-muted"">RFC: ${esc(c.rfc || '—')}</small>
                            <div class=""small text-muted"">${esc(c.email || '—')} · ${esc(c.telefono || '—')}</div>
                        </button>`;
                    }).join('');
                } else {
                    box.innerHTML = d.rows.map(p => {
                        var badgeEst = p.estatus
                            ? '<span class=""badge bg-' + (p.estatus === 'GANADO' ? 'success' : p.estatus === 'PERDIDO' ? 'secondary' : 'info') + '"">' + esc(p.estatus) + '</span>'
                            : '';
                        var badgeBe = p.businessEntityID
                            ? '<span class=""badge bg-success ms-1"" title=""Vinculado a cliente BriteVex #' + p.businessEntityID + '""><i class=""bi bi-link-45deg""></i> LORLEREL</span>'
                            : '<span class=""badge bg-light text-dark border ms-1"">CRM</span>';
                        return `
                        <button type=""button"" class=""list-group-item list-group-item-action""
                                data-src=""crm""
                                data-id=""${p.idProspecto}""
                                data-label=""${esc(p.nombre)} — ${esc(p.empresa || '')}"">
                            <div class=""d-flex justify-content-between align-items-start"">
                                <div class=""me-2""><strong>${esc(p.nombre)}</strong></div>
                                <div>${badgeEst}${badgeBe}</div>
                            </div>
                            <small class=""text-muted"">${esc(p.empresa || '—')}${p.rfc ? ' · RFC: ' + esc(p.rfc) : ''}</small>
                            <div class=""small text-muted"">${esc(p.correo || '—')} · ${esc(p.telefono || '—')}</div>
                            ${p.asignadoA ? '<div class=""small text-muted""><i class=""bi bi-person""></i> Asignado: ' + esc(p.asignadoA) + '</div>' : ''}
                        </button>`;
                    }).join('');
                }
                box.style.display = '';
            } catch (e) {
                console.error('Buscar cliente:', e);
                box.innerHTML = '<div class=""list-group-item text-danger small""><strong>Excepción JS:</strong> ' + esc(e.message) + '</div>';
            }
        }, 250);
    });

    document.getElementById('ntResultados').addEventListener('click', async function (ev) {
        var btn = ev.target.closest('button[data-src]'); if (!btn) return;
        if (btn.dataset.bloqueado === '1') {
            document.getElementById('ntProspectoSeleccionado').textContent = '✗ Cliente bloqueado en BriteVex — no se puede crear ticket.';
            return;
        }
        var src = btn.dataset.src;
        document.getElementById('ntProspectoSeleccionado').textContent = '⏳ Procesando...';
        try {
            var idProspecto;
            if (src === 'crm') {
                idProspecto = parseInt(btn.dataset.id, 10);
            } else {
                // BriteVex: si ya está vinculado lo usamos, si no lo vinculamos al vuelo
                if (btn.dataset.idProspecto) {
                    idProspecto = parseInt(btn.dataset.idProspecto, 10);
                } else {
                    var be = parseInt(btn.dataset.be, 10);
                    var rv = await fetch('/Crm/HelpDesk/api/clientes-lorlerel/' + be + '/vincular', { method: 'POST' });
                    var dv = await rv.json();
                    if (!dv.ok) throw new Error(dv.error || 'No se pudo vincular cliente BriteVex');
                    idProspecto = dv.idProspecto;
                }
            }
            document.getElementById('ntIdProspecto').value = idProspecto;
            document.getElementById('ntProspectoSeleccionado').textContent = '✓ ' + btn.dataset.label;
            document.getElementById('ntBuscarProspecto').value = btn.dataset.label;
            this.style.display = 'none';
        } catch (e) {
            document.getElementById('ntProspectoSeleccionado').textContent = '✗ ' + e.message;
        }
    });

    document.getElementById('ntBtnCrear').addEventListener('click', async function () {
        var err = document.getElementById('ntError'); err.classList.add('d-none');
        var idProspecto = parseInt(document.getElementById('ntIdProspecto').value || '0', 10);
        var titulo = document.getElementById('ntTitulo').value.trim();
        var descripcion = document.getElementById('ntDescripcion').value.trim();
        if (!idProspecto)  { err.textContent = 'Selecciona un cliente / prospecto.'; err.classList.remove('d-none'); return; }
        if (!titulo)       { err.textContent = 'El título es obligatorio.'; err.classList.remove('d-none'); return; }
        if (!descripcion)  { err.textContent = 'La descripción es obligatoria.'; err.classList.remove('d-none'); return; }

        this.disabled = true;
        try {
            var r = await fetch('/Crm/HelpDesk/api/crear', {
                method: 'POST',
                headers: { 'Content-Type': 'application/json' },
                body: JSON.stringify({
                    idProspecto, titulo, descripcion,
                    prioridad: document.getElementById('ntPrioridad').value,
                    asignadoA: document.getElementById('ntAsignadoA').value.trim() || null,
                    producto: document.getElementById('ntProducto').value.trim() || null,
                    zona: document.getElementById('ntZona').value.trim() || null,
                    linkSoporteRemoto: document.getElementById('ntLink').value.trim() || null
                })
            });
            var d = await r.json();
            if (!d.ok) throw new Error(d.error || 'No se pudo crear el ticket.');
            modalNuevo.hide();
            // Abrir el detalle nuevo como tab del TabManager si está disponible (sin ensuciar history).
            var urlNuevo = '/Crm/HelpDesk/detalle/' + d.idTicket;
            var tmNew = (window.self !== window.top && window.parent && window.parent.TabManager) ? window.parent.TabManager : null;
            if (tmNew) {
                var tabIdNew = 'tab-' + btoa(urlNuevo).replace(/[^a-zA-Z0-9]/g, '');
                tmNew.openTab(tabIdNew, urlNuevo, 'Ticket #' + d.idTicket, '<i class=""bi bi-ticket-detailed""></i>');
                cargar();
            } else {
                window.location.href = urlNuevo;
            }
        } catch (e) {
            err.textContent = e.message;
            err.classList.remove('d-none');
        } finally { this.disabled = false; }
    });

    cargar();
})();
</script>
");
            }
            );
        }
        #pragma warning restore 1998
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
