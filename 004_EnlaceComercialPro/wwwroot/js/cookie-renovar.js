// Admin box to check and renew the quoting-portal cookie: GET cookie-estado-portal, POST cookie-manual.
(function () {
    'use strict';
    const base = '/api/cotizador-britevex';
    const script = document.currentScript;
    const box = document.createElement('div');
    box.className = 'cookie-renovar card card-body mb-3';
    box.innerHTML = '<div class="small mb-2" data-estado>Consultando cookie...</div>'
        + '<textarea class="form-control form-control-sm mb-2" rows="2" placeholder="Pegar cookie"></textarea>'
        + '<button type="button" class="btn btn-sm btn-primary">Renovar cookie</button>';
    script.parentNode.insertBefore(box, script);
    const estado = box.querySelector('[data-estado]');
    const txt = box.querySelector('textarea');

    async function consultar() {
        try {
            const resp = await fetch(base + '/cookie-estado-portal', { credentials: 'same-origin' });
            const d = await resp.json();
            estado.textContent = d.tieneCookie
                ? `Cookie activa (${d.origen || ''}) actualizada ${d.ultimaActualizacionUtc ? new Date(d.ultimaActualizacionUtc).toLocaleString() : ''}`
                : 'Sin cookie en memoria.';
        } catch {
            estado.textContent = 'No se pudo consultar el estado de la cookie.';
        }
    }
    box.querySelector('button').addEventListener('click', async () => {
        const cookie = txt.value.trim();
        if (!cookie) return;
        const token = document.querySelector('input[name="__RequestVerificationToken"]')?.value || '';
        const resp = await fetch(base + '/cookie-manual', {
            method: 'POST',
            credentials: 'same-origin',
            headers: { 'Content-Type': 'application/json', 'RequestVerificationToken': token },
            body: JSON.stringify({ cookie })
        });
        const d = await resp.json().catch(() => ({}));
        if (resp.ok && d.ok) { txt.value = ''; consultar(); }
        else estado.textContent = d.error || 'No se pudo registrar la cookie.';
    });
    consultar();
})();
