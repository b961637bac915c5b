// Templates page (#templatesPage): lists /Crm/Plantillas/api/lista per document type, filters, search,
// archived toggle, and the create/edit modal that saves through /Crm/Plantillas/api/guardar.
(function () {
    'use strict';
    const page = document.getElementById('templatesPage');
    if (!page) return;
    const TIPOS = ['COTIZACION', 'CONTRARECIBO'];
    const $ = id => document.getElementById(id);
    const body = $('templatesBody');
    const status = $('statusLabel');
    const summary = $('resultSummary');
    const overlay = $('templateFormModalOverlay');
    const state = { rows: [], categoria: '', tipo: '', archivadas: false, texto: '', editId: null };

    function token() { return document.querySelector('input[name="__RequestVerificationToken"]')?.value || ''; }
    function esc(s) { return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c])); }

    async function cargar() {
        status.textContent = 'Cargando plantillas...';
        state.rows = [];
        for (const t of TIPOS) {
            try {
                const r = await fetch('/Crm/Plantillas/api/lista?tipo=' + t, { credentials: 'same-origin' });
                const d = await r.json();
                (d.rows || []).forEach(p => state.rows.push({
                    id: p.idPlantilla, nombre: p.nombre, tipo: 'Document', categoria: p.tipoDocumento,
                    asunto: p.nombre, version: p.modo, activa: p.activa, html: p.htmlScriban || ''
                }));
            } catch { /* tipo sin datos */ }
        }
        pintarFiltros();
        pintar();
    }
    function pintarFiltros() {
        const cats = $('filterCategories');
        cats.querySelectorAll('[data-category]:not([data-category=""])').forEach(b => b.remove());
        [...new Set(state.rows.map(r => r.categoria))].forEach(c => {
            const b = document.createElement('button');
            b.type = 'button'; b.className = 'filter-button'; b.dataset.category = c; b.textContent = c;
            cats.appendChild(b);
        });
        const sel = $('templateCategory');
        sel.innerHTML = TIPOS.map(t => `<option value="${t}">${t}</option>`).join('');
    }
    function pintar() {
        const q = state.texto.toLowerCase();
        const rows = state.rows.filter(r => r.activa !== state.archivadas
            && (!state.categoria || r.categoria === state.categoria)
            && (!state.tipo || r.tipo === state.tipo)
            && (!q || `${r.nombre} ${r.asunto}`.toLowerCase().includes(q)));
        body.innerHTML = rows.length ? rows.map(r => `<tr>
            <td>${esc(r.nombre)}</td><td>${esc(r.tipo)}</td><td>${esc(r.categoria)}</td><td>${esc(r.asunto)}</td><td>${esc(r.version)}</td>
            <td class="col-actions"><button type="button" class="btn btn-sm btn-link" data-edit="${r.id}">Editar</button></td></tr>`).join('')
            : '<tr><td colspan="6" class="empty-state">Sin plantillas.</td></tr>';
        status.textContent = state.archivadas ? 'Plantillas archivadas' : 'Plantillas activas';
        summary.textContent = `${rows.length} de ${state.rows.length}`;
    }
    function activar(cont, btn) {
        cont.querySelectorAll('.filter-button').forEach(b => b.classList.toggle('is-active', b === btn));
    }
    $('filterCategories').addEventListener('click', e => {
        const b = e.target.closest('[data-category]'); if (!b) return;
        state.categoria = b.dataset.category; activar($('filterCategories'), b); pintar();
    });
    $('filterTypes').addEventListener('click', e => {
        const b = e.target.closest('[data-type]'); if (!b) return;
        state.tipo = b.dataset.type; activar($('filterTypes'), b); pintar();
    });
    $('toggleArchivedButton').addEventListener('click', () => {
        state.archivadas = !state.archivadas;
        $('toggleArchivedLabel').textContent = state.archivadas ? 'Ver activas' : 'Ver archivadas';
        pintar();
    });
    $('searchInput').addEventListener('input', e => { state.texto = e.target.value.trim(); pintar(); });

    // ----- modal
    const html = $('templateBodyHtml');
    const frame = $('templatePreviewFrame');
    const config = $('templateConfigTab');
    function tab(nombre) {
        document.querySelectorAll('.html-tab').forEach(t => t.classList.toggle('is-active', t.dataset.tab === nombre));
        html.hidden = nombre !== 'code';
        frame.hidden = nombre !== 'preview';
        config.hidden = nombre !== 'config';
        if (nombre === 'preview') frame.srcdoc = html.value;
        if (nombre === 'config') $('templateConfigFrame').textContent = 'Sin ajustes adicionales para esta plantilla.';
    }
    function tipoCambio() {
        const email = $('templateType').value === 'Email';
        document.querySelector('[data-email-hint]').hidden = !email;
        document.querySelector('[data-document-hint]').hidden = email;
    }
    function abrir(r) {
        state.editId = r ? r.id : null;
        $('templateFormModalTitle').textContent = r ? 'Editar plantilla' : 'Nueva plantilla';
        $('templateName').value = r ? r.nombre : '';
        $('templateType').value = 'Document';
        $('templateCategory').value = r ? r.categoria : TIPOS[0];
        $('templateSubject').value = r ? r.asunto : '';
        html.value = r ? r.html : '';
        $('templateBodyPlainText').value = '';
        tipoCambio(); tab('code');
        overlay.hidden = false;
    }
    document.querySelectorAll('.html-tab').forEach(t => t.addEventListener('click', () => tab(t.dataset.tab)));
    $('templateType').addEventListener('change', tipoCambio);
    $('createTemplateButton')?.addEventListener('click', () => abrir(null));
    body.addEventListener('click', e => {
        const b = e.target.closest('[data-edit]'); if (!b) return;
        abrir(state.rows.find(r => String(r.id) === b.dataset.edit));
    });
    document.querySelectorAll('[data-close-modal]').forEach(b => b.addEventListener('click', () => { $(b.dataset.closeModal).hidden = true; }));
    $('saveTemplateButton').addEventListener('click', async () => {
        const nombre = $('templateName').value.trim();
        if (!nombre || !html.value.trim()) { alert('Nombre y código HTML son obligatorios.'); return; }
        const resp = await fetch('/Crm/Plantillas/api/guardar', {
            method: 'POST', credentials: 'same-origin',
            headers: { 'Content-Type': 'application/json', 'RequestVerificationToken': token() },
            body: JSON.stringify({ idPlantilla: state.editId, tipoDocumento: $('templateCategory').value, nombre, modo: 'AVANZADO', htmlScriban: html.value, activa: true })
        });
        const d = await resp.json().catch(() => ({}));
        if (!resp.ok || !d.ok) { alert(d.error || 'No se pudo guardar.'); return; }
        overlay.hidden = true;
        cargar();
    });
    cargar();
})();
