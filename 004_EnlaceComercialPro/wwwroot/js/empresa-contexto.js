// Company switch modal (#modalCambiarEmpresa): lists /api/system/empresas, filters, posts /api/system/switch-empresa.
(function () {
    'use strict';
    const modal = document.getElementById('modalCambiarEmpresa');
    if (!modal) return;
    const lista = document.getElementById('listaEmpresasContexto');
    const buscar = document.getElementById('inpBuscarEmpresa');
    let empresas = [];
    let seleccion = null;

    function token() {
        return document.querySelector('input[name="__RequestVerificationToken"]')?.value || '';
    }
    function esc(s) {
        return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c]));
    }
    function pintar() {
        const q = (buscar.value || '').trim().toLowerCase();
        const filas = empresas.filter(e => !q || `${e.displayName} ${e.dbName} ${e.rfc}`.toLowerCase().includes(q));
        lista.innerHTML = filas.length
            ? filas.map(e => `<button type="button" class="list-group-item list-group-item-action${e.dbName === seleccion ? ' active' : ''}" data-db="${esc(e.dbName)}">
                   <strong>${esc(e.displayName)}</strong> <small class="text-muted">${esc(e.rfc)} · ${esc(e.dbName)}</small></button>`).join('')
            : '<div class="text-muted small p-2">Sin empresas.</div>';
        lista.classList.add('list-group');
    }
    async function cargar() {
        lista.innerHTML = '<div class="text-muted small p-2">Cargando...</div>';
        try {
            const resp = await fetch('/api/system/empresas', { credentials: 'same-origin' });
            const data = await resp.json();
            empresas = data.empresas || [];
        } catch {
            empresas = [];
        }
        pintar();
    }
    lista.addEventListener('click', ev => {
        const b = ev.target.closest('[data-db]');
        if (!b) return;
        seleccion = b.dataset.db;
        pintar();
    });
    buscar.addEventListener('input', pintar);
    document.getElementById('btnLimpiarBusquedaEmpresa')?.addEventListener('click', () => { buscar.value = ''; pintar(); });
    document.getElementById('btnCambiarEmpresa')?.addEventListener('click', async () => {
        if (!seleccion) return;
        const resp = await fetch('/api/system/switch-empresa', {
            method: 'POST',
            credentials: 'same-origin',
            headers: { 'Content-Type': 'application/json', 'RequestVerificationToken': token() },
            body: JSON.stringify({ dbName: seleccion })
        });
        const data = await resp.json().catch(() => ({}));
        if (resp.ok && data.success) location.reload();
        else alert(data.error || 'No se pudo cambiar de empresa.');
    });
    modal.addEventListener('show.bs.modal', cargar);
})();
