// Shared page helpers: antiforgery token and JSON fetch.
(function () {
    'use strict';
    function getToken() {
        return document.querySelector('input[name="__RequestVerificationToken"]')?.value || '';
    }
    async function fetchJson(url, options = {}) {
        const headers = Object.assign({ 'Accept': 'application/json' }, options.headers || {});
        const token = getToken();
        if (token) headers['RequestVerificationToken'] = token;
        let body = options.body;
        if (body && !(body instanceof FormData) && typeof body !== 'string') {
            headers['Content-Type'] = 'application/json';
            body = JSON.stringify(body);
        }
        const resp = await fetch(url, Object.assign({}, options, { headers, body, credentials: 'same-origin' }));
        const type = resp.headers.get('Content-Type') || '';
        const data = type.includes('json') ? await resp.json() : await resp.text();
        if (!resp.ok) {
            const msg = (data && (data.error || data.message)) || `HTTP ${resp.status}`;
            throw new Error(msg);
        }
        return data;
    }
    function escapeHtml(s) {
        return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c]));
    }
    window.getToken = window.getToken || getToken;
    window.fetchJson = window.fetchJson || fetchJson;
    window.escapeHtml = window.escapeHtml || escapeHtml;
})();
