// Recetario feed: lists the weekly menus (/api/recetario/menus) as cards in #divProcesos, filters them with
// #txtBuscarVale, and a card's button creates its requisition (POST /api/recetario/menus/{id}/requisicion).
(function () {
    'use strict';
    const cont = document.getElementById('divProcesos');
    if (!cont) return;
    const buscar = document.getElementById('txtBuscarVale');
    let menus = [];
    function esc(s) { return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c])); }
    function fecha(v) { return v ? new Date(v).toLocaleDateString('es-MX') : ''; }
    function token() { return document.querySelector('input[name="__RequestVerificationToken"]')?.value || ''; }
    function get(o, k) { return o[k] ?? o[k.charAt(0).toUpperCase() + k.slice(1)]; }

    function pintar() {
        const q = (buscar?.value || '').trim().toLowerCase();
        const filas = menus.filter(mn => !q || JSON.stringify(mn).toLowerCase().includes(q));
        cont.innerHTML = filas.length ? filas.map(mn => `<div class="glass-card card-wrapper p-3">
                <h3 class="h6">Menú #${esc(get(mn, 'idMenu'))} · Planta ${esc(get(mn, 'idPlanta'))}</h3>
                <p class="small mb-1">${fecha(get(mn, 'fechaInicio'))} – ${fecha(get(mn, 'fechaFin'))} · ${esc(get(mn, 'comensales'))} comensales</p>
                <p class="small text-muted">${esc(get(mn, 'observacion'))}</p>
                <button type="button" class="btn-requisicion" data-menu="${esc(get(mn, 'idMenu'))}">Generar requisición</button>
            </div>`).join('') : '<div class="text-muted">Sin registros.</div>';
    }
    cont.addEventListener('click', async e => {
        const b = e.target.closest('[data-menu]');
        if (!b) return;
        b.disabled = true;
        const r = await fetch(`/api/recetario/menus/${b.dataset.menu}/requisicion`, {
            method: 'POST', credentials: 'same-origin',
            headers: { 'Content-Type': 'application/json', 'RequestVerificationToken': token() },
            body: JSON.stringify({ grupos: null, stockSemana: null })
        });
        const d = await r.json().catch(() => ({}));
        alert(d.mensaje || (d.ok ? 'Requisición creada.' : 'No se pudo crear la requisición.'));
        b.disabled = false;
    });
    buscar?.addEventListener('input', pintar);
    document.getElementById('btnAutorizarBiometria')?.addEventListener('click', () =>
        alert('La autorización de pendientes no está disponible en este servidor.'));
    fetch('/api/recetario/menus', { credentials: 'same-origin' })
        .then(r => r.json())
        .then(d => { menus = d.menus || []; pintar(); })
        .catch(() => { cont.innerHTML = '<div class="text-muted">No se pudo cargar el recetario.</div>'; });
})();
