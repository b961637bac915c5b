// Purchasing page helpers: window.ComprasController { config(id), getJson(url, params), postJson(url, body), esc, money }.
(function () {
    'use strict';
    function token() { return document.querySelector('input[name="__RequestVerificationToken"]')?.value || ''; }
    function config(id) {
        try { return JSON.parse(document.getElementById(id)?.textContent || '{}'); } catch { return {}; }
    }
    async function getJson(url, params) {
        const qs = params ? '?' + new URLSearchParams(Object.entries(params).filter(([, v]) => v !== '' && v != null)) : '';
        const r = await fetch(url + qs, { credentials: 'same-origin', headers: { 'Accept': 'application/json' } });
        if (!r.ok) throw new Error(`HTTP ${r.status}`);
        return r.json();
    }
    async function postJson(url, body) {
        const r = await fetch(url, {
            method: 'POST', credentials: 'same-origin',
            headers: { 'Content-Type': 'application/json', 'RequestVerificationToken': token() },
            body: JSON.stringify(body ?? {})
        });
        const d = await r.json().catch(() => ({}));
        if (!r.ok) throw new Error(d.error || d.mensaje || `HTTP ${r.status}`);
        return d;
    }
    function esc(s) { return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c])); }
    function money(v) { return Number(v || 0).toLocaleString('es-MX', { style: 'currency', currency: 'MXN' }); }
    window.ComprasController = { config, getJson, postJson, esc, money };
})();
