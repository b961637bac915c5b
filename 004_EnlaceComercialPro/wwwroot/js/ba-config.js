// Commercial configuration page: the unit tabs (buttons with data-target panels) and the live exchange-rate
// example under the currency fields. The server exposes no endpoint to read or store these settings.
(function () {
    'use strict';
    const $ = id => document.getElementById(id);
    const tabs = [...document.querySelectorAll('[id^="ba-cfg-unids-tab-"][data-target]')];
    tabs.forEach(t => t.addEventListener('click', () => tabs.forEach(x => {
        const activo = x === t;
        x.classList.toggle('active', activo);
        x.setAttribute('aria-selected', activo);
        const panel = $(x.dataset.target);
        if (panel) panel.hidden = !activo;
    })));

    function ejemplo() {
        const local = ($('ba-cfg-regional-moneda-local')?.value || '').trim() || 'local';
        const ref = ($('ba-cfg-regional-moneda-ref')?.value || '').trim() || 'referencia';
        const tc = parseFloat(($('ba-cfg-regional-tc')?.value || '').replace(',', '.'));
        const ok = tc > 0;
        if ($('ba-cfg-regional-exGlobal')) $('ba-cfg-regional-exGlobal').textContent = ok ? `1 ${ref} = ${tc} ${local}` : '';
        if ($('ba-cfg-regional-exLocal')) $('ba-cfg-regional-exLocal').textContent = ok ? `100 ${local} = ${(100 / tc).toFixed(2)} ${ref}` : '';
        const grid = $('ba-cfg-regional-problem-grid');
        if (grid) {
            grid.hidden = ok || !$('ba-cfg-regional-tc')?.value;
            if ($('ba-cfg-regional-problem-fx')) $('ba-cfg-regional-problem-fx').textContent = ok ? '' : 'El tipo de cambio debe ser un número mayor que cero.';
        }
    }
    ['ba-cfg-regional-moneda-local', 'ba-cfg-regional-moneda-ref', 'ba-cfg-regional-tc'].forEach(id => $(id)?.addEventListener('input', ejemplo));
    ejemplo();
})();
