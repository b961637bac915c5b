// Landings list: replaces the skeleton (#saasSkeletonData) with the landing table; publish/unpublish, delete, open editor.
(function () {
    'use strict';
    const root = document.getElementById('saasSkeletonData');
    if (!root || !window.Landings) return;
    function esc(s) { return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c])); }
    async function cargar() {
        try {
            const rows = await Landings.listar();
            root.innerHTML = `<div class="flex items-center justify-between mb-6"><h2 class="text-xl font-semibold">Landing pages</h2>
                <a class="btn btn-primary btn-sm" href="/Crm/Landings/editor">Nueva landing</a></div>
                <div class="saas-card mb-6"><div class="overflow-x-auto"><table class="saas-table">
                <thead><tr><th>Nombre</th><th>Slug</th><th>Estado</th><th>Vistas</th><th>Leads</th><th></th></tr></thead><tbody>`
                + (rows.length ? rows.map(l => `<tr data-id="${l.idLanding}">
                    <td>${esc(l.nombre)}</td><td>${esc(l.slug)}</td><td>${esc(l.estado)}</td><td>${l.vistas}</td><td>${l.leads}</td>
                    <td class="text-nowrap"><a class="btn btn-link btn-sm" href="/Crm/Landings/editor?id=${l.idLanding}">Editar</a>
                    <button type="button" class="btn btn-link btn-sm" data-publicar="${l.estado === 'Publicada' ? 0 : 1}">${l.estado === 'Publicada' ? 'Despublicar' : 'Publicar'}</button>
                    <button type="button" class="btn btn-link btn-sm text-danger" data-eliminar>Eliminar</button></td></tr>`).join('')
                  : '<tr><td colspan="6">Sin landing pages.</td></tr>')
                + '</tbody></table></div></div>';
        } catch (e) {
            root.innerHTML = `<div class="saas-card p-6 text-danger">No se pudieron cargar las landings: ${esc(e.message)}</div>`;
        }
    }
    root.addEventListener('click', async e => {
        const tr = e.target.closest('tr[data-id]');
        if (!tr) return;
        const id = tr.dataset.id;
        try {
            if (e.target.closest('[data-publicar]')) await Landings.publicar(id, e.target.closest('[data-publicar]').dataset.publicar === '1');
            else if (e.target.closest('[data-eliminar]')) { if (!confirm('¿Eliminar esta landing?')) return; await Landings.eliminar(id); }
            else return;
            cargar();
        } catch (err) { alert(err.message); }
    });
    cargar();
})();
