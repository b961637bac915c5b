// CRM page helpers: window.CrmBase { token, esc, money, fecha, getJson, postJson }.
(function () {
    'use strict';
    function token() {
        return document.querySelector('input[name="__RequestVerificationToken"]')?.value || '';
    }
    function esc(s) {
        return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c]));
    }
    function money(v) {
        return v == null ? '' : Number(v).toLocaleString('es-MX', { style: 'currency', currency: 'MXN' });
    }
    function fecha(v) {
        return v ? new Date(v).toLocaleDateString('es-MX') : '';
    }
    async function getJson(url) {
        const resp = await fetch(url, { credentials: 'same-origin', headers: { 'Accept': 'application/json' } });
        if (!resp.ok) throw new Error(`HTTP ${resp.status}`);
        return resp.json();
    }
    async function postJson(url, body) {
        const resp = await fetch(url, {
            method: 'POST',
            credentials: 'same-origin',
            headers: { 'Content-Type': 'application/json', 'Accept': 'application/json', 'RequestVerificationToken': token() },
            body: JSON.stringify(body ?? {})
        });
        const data = await resp.json().catch(() => ({}));
        if (!resp.ok || data.ok === false) throw new Error(data.error || `HTTP ${resp.status}`);
        return data;
    }
    window.CrmBase = { token, esc, money, fecha, getJson, postJson };
})();
