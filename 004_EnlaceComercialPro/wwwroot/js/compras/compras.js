// Purchasing helpers: window.Compras { getJson, esc, money, fecha, campo, descargarCsv }.
(function () {
    'use strict';
    async function getJson(url) {
        const r = await fetch(url, { credentials: 'same-origin', headers: { 'Accept': 'application/json' } });
        const d = await r.json().catch(() => ({}));
        if (!r.ok || d.ok === false) throw new Error(d.error || d.mensaje || `HTTP ${r.status}`);
        return d;
    }
    function esc(s) { return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c])); }
    function money(v) { return Number(v || 0).toLocaleString('es-MX', { style: 'currency', currency: 'MXN' }); }
    function fecha(v) { return v ? new Date(v).toLocaleDateString('es-MX') : ''; }
    // First present value among several possible property names (camelCase or PascalCase).
    function campo(o, ...nombres) {
        for (const n of nombres) {
            if (o[n] != null) return o[n];
            const p = n.charAt(0).toUpperCase() + n.slice(1);
            if (o[p] != null) return o[p];
        }
        return '';
    }
    function descargarCsv(nombre, filas) {
        const csv = filas.map(f => f.map(v => '"' + String(v ?? '').replace(/"/g, '""') + '"').join(',')).join('\r\n');
        const a = document.createElement('a');
        a.href = URL.createObjectURL(new Blob(['\ufeff' + csv], { type: 'text/csv;charset=utf-8' }));
        a.download = nombre + '.csv';
        a.click();
        URL.revokeObjectURL(a.href);
    }
    window.Compras = { getJson, esc, money, fecha, campo, descargarCsv };
})();
