// Module page helpers: window.Modulo { token, esc, getJson, post } (antiforgery header RequestVerificationToken).
(function () {
    'use strict';
    function token() { return document.querySelector('input[name="__RequestVerificationToken"]')?.value || ''; }
    function esc(s) { return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c])); }
    async function getJson(url) {
        const r = await fetch(url, { credentials: 'same-origin', headers: { 'Accept': 'application/json' } });
        if (!r.ok) throw new Error(`HTTP ${r.status}`);
        return r.json();
    }
    async function post(url) {
        const r = await fetch(url, { method: 'POST', credentials: 'same-origin', headers: { 'RequestVerificationToken': token() } });
        const d = await r.json().catch(() => ({}));
        if (!r.ok) throw new Error(d.error || `HTTP ${r.status}`);
        return d;
    }
    window.Modulo = { token, esc, getJson, post };
})();
