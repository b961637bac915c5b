// XML accounting page: lists the CFDI pending in the active accounting company
// (GET /api/EnlaceComercialPro/contabilidad/pendientes) and creates a journal entry per row
// (POST /api/EnlaceComercialPro/contabilidad/crear-poliza?uuid=). The view has no markup, so the list is placed here.
(function () {
    'use strict';
    const { esc, getJson, post } = window.Modulo;
    const BASE = '/api/EnlaceComercialPro/contabilidad/';
    const script = document.currentScript;
    const root = document.createElement('section');
    root.className = 'mod-page';
    root.innerHTML = '<div class="mod-toolbar"><h2>Contabilización de XML</h2><label><input type="checkbox" data-solo checked> Solo pendientes</label>'
        + '<button type="button" class="btn btn-sm btn-secondary" data-recargar>Actualizar</button></div>'
        + '<div class="mod-status" data-status></div><div class="table-responsive"><table class="table table-sm mod-table"><thead></thead><tbody></tbody></table></div>';
    (document.querySelector('main') || script.parentNode).insertBefore(root, document.querySelector('main') ? null : script);
    const status = root.querySelector('[data-status]');
    const uuidDe = r => r.UUID || r.uuid || r.Uuid || r.UUID_P || r.Numero || '';

    async function cargar() {
        status.textContent = 'Consultando...';
        try {
            const d = await getJson(BASE + 'pendientes?soloPendientes=' + (root.querySelector('[data-solo]').checked ? 1 : 0));
            if (d && d.success === false) throw new Error(d.error);
            const rows = Array.isArray(d) ? d : (d.data || d.rows || d.items || []);
            const cols = rows.length ? Object.keys(rows[0]).filter(k => typeof rows[0][k] !== 'object').slice(0, 8) : [];
            root.querySelector('thead').innerHTML = `<tr>${cols.map(c => `<th>${esc(c)}</th>`).join('')}<th></th></tr>`;
            root.querySelector('tbody').innerHTML = rows.map(r => `<tr>${cols.map(c => `<td>${esc(r[c])}</td>`).join('')}`
                + `<td><button type="button" class="btn btn-sm btn-primary" data-uuid="${esc(uuidDe(r))}">Crear póliza</button></td></tr>`).join('');
            status.textContent = rows.length ? `${rows.length} comprobantes` : 'Sin comprobantes pendientes.';
        } catch (e) {
            status.textContent = 'No se pudo consultar: ' + e.message;
        }
    }
    root.addEventListener('click', async e => {
        if (e.target.closest('[data-recargar]')) { cargar(); return; }
        const b = e.target.closest('[data-uuid]');
        if (!b) return;
        b.disabled = true;
        try {
            const d = await post(BASE + 'crear-poliza?uuid=' + encodeURIComponent(b.dataset.uuid));
            if (d.success === false) throw new Error(d.error);
            b.closest('tr').classList.add('table-success');
            b.textContent = 'Creada';
        } catch (err) {
            alert(err.message);
            b.disabled = false;
        }
    });
    root.querySelector('[data-solo]').addEventListener('change', cargar);
    cargar();
})();
