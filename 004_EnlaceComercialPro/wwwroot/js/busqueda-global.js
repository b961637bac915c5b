// Global search box placed where the partial renders; queries /Crm/Busqueda/api?q=.
(function () {
    'use strict';
    const script = document.currentScript;
    const box = document.createElement('div');
    box.className = 'busqueda-global position-relative';
    box.innerHTML = '<input type="search" class="form-control form-control-sm" placeholder="Buscar..." autocomplete="off" />'
        + '<div class="list-group position-absolute w-100 shadow-sm" style="z-index:1050" hidden></div>';
    script.parentNode.insertBefore(box, script);
    const input = box.querySelector('input');
    const res = box.querySelector('.list-group');
    let timer = null;

    function esc(s) {
        return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c]));
    }
    async function buscar(q) {
        try {
            const resp = await fetch('/Crm/Busqueda/api?q=' + encodeURIComponent(q), { credentials: 'same-origin' });
            const data = await resp.json();
            const rows = data.rows || [];
            res.innerHTML = rows.length
                ? rows.map(r => `<a class="list-group-item list-group-item-action" href="${esc(r.url)}"><small class="text-muted">${esc(r.tipo)}</small> ${esc(r.titulo)}<br><small>${esc(r.subtitulo)}</small></a>`).join('')
                : '<div class="list-group-item text-muted small">Sin resultados</div>';
            res.hidden = false;
        } catch {
            res.hidden = true;
        }
    }
    input.addEventListener('input', () => {
        clearTimeout(timer);
        const q = input.value.trim();
        if (q.length < 2) { res.hidden = true; return; }
        timer = setTimeout(() => buscar(q), 300);
    });
    input.addEventListener('keydown', e => { if (e.key === 'Escape') res.hidden = true; });
    document.addEventListener('click', e => { if (!box.contains(e.target)) res.hidden = true; });
})();
