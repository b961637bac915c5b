// Landing-page API helpers for the landings screens: window.Landings { listar, publicar, eliminar }.
(function () {
    'use strict';
    const BASE = '/Crm/Landings/api/';
    function token() { return document.querySelector('input[name="__RequestVerificationToken"]')?.value || ''; }
    async function post(url, body) {
        const r = await fetch(url, {
            method: 'POST', credentials: 'same-origin',
            headers: { 'Content-Type': 'application/json', 'RequestVerificationToken': token() },
            body: JSON.stringify(body ?? {})
        });
        const d = await r.json().catch(() => ({}));
        if (!r.ok || d.ok === false) throw new Error(d.error || `HTTP ${r.status}`);
        return d;
    }
    window.Landings = {
        async listar() {
            const r = await fetch(BASE + 'list', { credentials: 'same-origin' });
            const d = await r.json();
            if (!r.ok || !d.ok) throw new Error(d.error || `HTTP ${r.status}`);
            return d.rows || [];
        },
        publicar: (id, publicar) => post(BASE + id + '/publicar', { publicar }),
        eliminar: id => post(BASE + id + '/eliminar')
    };
})();
