// Shared formatters for page scripts: esc (HTML escape), fmtDate, fmtMoney.
(function () {
    'use strict';
    window.esc = window.esc || function (s) {
        return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c]));
    };
    window.fmtDate = window.fmtDate || function (v) {
        if (!v) return '';
        const d = new Date(v);
        return isNaN(d) ? String(v) : d.toLocaleString('es-MX', { dateStyle: 'short', timeStyle: 'short' });
    };
    window.fmtMoney = window.fmtMoney || function (v) {
        return Number(v || 0).toLocaleString('es-MX', { style: 'currency', currency: 'MXN' });
    };
})();
