// Marketing dashboard: replaces the skeleton (#saasSkeletonData) with the funnel from /Crm/Marketing/api/embudo.
(function () {
    'use strict';
    const root = document.getElementById('saasSkeletonData');
    if (!root) return;
    function esc(s) { return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c])); }
    function tabla(titulo, campo, filas) {
        return `<div class="saas-card p-6"><h3 class="font-semibold mb-2">${titulo}</h3><table class="saas-table"><thead><tr><th>${titulo}</th><th>Leads</th><th>Ganados</th></tr></thead><tbody>`
            + (filas.length ? filas.map(f => `<tr><td>${esc(f[campo])}</td><td>${f.leads}</td><td>${f.ganados}</td></tr>`).join('') : '<tr><td colspan="3">Sin datos</td></tr>')
            + '</tbody></table></div>';
    }
    async function cargar(dias) {
        try {
            const r = await fetch('/Crm/Marketing/api/embudo?dias=' + dias, { credentials: 'same-origin' });
            const d = await r.json();
            if (!r.ok || !d.ok) throw new Error(d.error || `HTTP ${r.status}`);
            const e = d.embudo;
            root.innerHTML = `<div class="flex items-center justify-between"><h2 class="text-xl font-semibold">Marketing</h2>
                <select class="form-select form-select-sm w-auto" data-dias>${[30, 90, 180, 365].map(n => `<option value="${n}"${n === e.dias ? ' selected' : ''}>Últimos ${n} días</option>`).join('')}</select></div>
                <div class="saas-card"><div class="grid grid-cols-2 md:grid-cols-4 gap-4 p-6">
                    <div><div class="text-muted small">Leads</div><div class="fs-4 fw-semibold">${e.totalLeads}</div></div>
                    <div><div class="text-muted small">Ganados</div><div class="fs-4 fw-semibold">${e.totalGanados}</div></div>
                    <div><div class="text-muted small">Conversión</div><div class="fs-4 fw-semibold">${Number(e.tasaConversion).toFixed(1)}%</div></div>
                    <div><div class="text-muted small">Periodo</div><div class="fs-4 fw-semibold">${e.dias} días</div></div>
                </div></div>
                <div class="grid grid-cols-1 md:grid-cols-2 gap-6">${tabla('Canal', 'canal', e.porCanal || [])}${tabla('Campaña', 'campania', e.porCampania || [])}</div>`;
            root.querySelector('[data-dias]').addEventListener('change', ev => cargar(ev.target.value));
        } catch (err) {
            root.innerHTML = `<div class="saas-card p-6 text-danger">No se pudo cargar el embudo: ${esc(err.message)}</div>`;
        }
    }
    cargar(90);
})();
