// AI usage page: tab switching (data-ia-tab / data-ia-panel) and the statistics from /api/ia-usage/resumen
// ("Sincronizar consumo"): per-feature ranking, per-provider/model ranking and the daily chart.
(function () {
    'use strict';
    const q = s => document.querySelector(s);
    function esc(s) { return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c])); }
    function usd(v) { return '$' + Number(v || 0).toFixed(4); }

    document.querySelectorAll('[data-ia-tab]').forEach(b => b.addEventListener('click', () => {
        document.querySelectorAll('[data-ia-tab]').forEach(x => x.classList.toggle('active', x === b));
        document.querySelectorAll('[data-ia-panel]').forEach(p => p.classList.toggle('active', p.dataset.iaPanel === b.dataset.iaTab));
    }));

    function filas(rows, nombre) {
        return rows.length ? rows.map(r => `<tr><td>${esc(nombre(r))}</td><td class="right mono">${Number(r.tokens || 0).toLocaleString('es-MX')}</td>`
            + `<td class="right mono">${usd(r.costoUsd)}</td><td>${esc(r.modelo || '')}</td></tr>`).join('')
            : '<tr><td colspan="4" class="empty">Sin consumo registrado.</td></tr>';
    }
    async function sincronizar() {
        const bodies = document.querySelectorAll('[data-ia-stats-by-module-body]');
        try {
            const r = await fetch('/api/ia-usage/resumen?dias=30', { credentials: 'same-origin' });
            const d = await r.json();
            if (!r.ok || !d.ok) throw new Error(d.error || `HTTP ${r.status}`);
            if (bodies[0]) bodies[0].innerHTML = filas(d.porFeature || [], x => x.feature);
            if (bodies[1]) bodies[1].innerHTML = filas(d.porProveedor || [], x => x.proveedor);
            const chart = q('[data-ia-stats-user-chart]');
            if (chart) {
                const dias = d.porDia || [];
                const max = Math.max(1, ...dias.map(x => x.tokens || 0));
                chart.innerHTML = dias.length ? dias.map(x => `<div class="ai-bar" title="${esc(String(x.dia).slice(0, 10))}: ${x.tokens} tokens">`
                    + `<span data-h="${Math.round((x.tokens || 0) * 100 / max)}"></span></div>`).join('') : '<span>Sin consumo en el periodo.</span>';
                chart.querySelectorAll('[data-h]').forEach(s => { s.style.height = s.dataset.h + '%'; });
            }
        } catch (e) {
            bodies.forEach(b => { b.innerHTML = `<tr><td colspan="4" class="empty">${esc(e.message)}</td></tr>`; });
        }
    }
    q('[data-ia-sync]')?.addEventListener('click', sincronizar);
    sincronizar();
})();
