// Table of licences due for renewal, from /api/cotizador-britevex/por-renovar, placed where the partial renders.
(function () {
    'use strict';
    const script = document.currentScript;
    const wrap = document.createElement('div');
    wrap.className = 'licencias-tablero table-responsive';
    script.parentNode.insertBefore(wrap, script);

    function esc(s) {
        return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c]));
    }
    function fecha(v) { return v ? new Date(v).toLocaleDateString('es-MX') : ''; }

    fetch('/api/cotizador-britevex/por-renovar', { credentials: 'same-origin' })
        .then(r => r.ok ? r.json() : [])
        .then(rows => {
            if (!rows.length) { wrap.innerHTML = '<p class="text-muted small">Sin licencias por renovar.</p>'; return; }
            wrap.innerHTML = '<table class="table table-sm"><thead><tr><th>Cliente</th><th>Serie</th><th>Producto</th><th>Estado</th><th>Días</th><th>Renovación</th></tr></thead><tbody>'
                + rows.map(r => `<tr><td>${esc(r.Cliente)}</td><td>${esc(r.Serie)}</td><td>${esc(r.Producto)}</td><td>${esc(r.Estado)}</td><td>${esc(r.DiasParaVencer)}</td><td>${fecha(r.Renovacion)}</td></tr>`).join('')
                + '</tbody></table>';
        })
        .catch(() => { wrap.innerHTML = '<p class="text-muted small">No se pudo cargar el tablero.</p>'; });
})();
