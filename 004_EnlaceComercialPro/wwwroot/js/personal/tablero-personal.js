// Personnel board: resolves the "~/" image paths the markup writes literally, swaps to the animated
// data-gif on hover, switches tabs, and opens the panel (.popup-panel[data-route]) of the clicked card.
(function () {
    'use strict';
    const raiz = p => (p && p.startsWith('~/')) ? p.slice(1) : p;
    document.querySelectorAll('img[src^="~/"], img[data-gif^="~/"]').forEach(img => {
        img.setAttribute('src', raiz(img.getAttribute('src')));
        if (img.dataset.gif) img.dataset.gif = raiz(img.dataset.gif);
    });
    document.querySelectorAll('img[data-gif]').forEach(img => {
        const png = img.getAttribute('src');
        const card = img.closest('.card') || img;
        card.addEventListener('mouseenter', () => { img.src = img.dataset.gif; });
        card.addEventListener('mouseleave', () => { img.src = png; });
    });

    document.querySelectorAll('[data-tab]').forEach(tab => tab.addEventListener('click', () => {
        document.querySelectorAll('[data-tab]').forEach(t => {
            const activo = t === tab;
            t.classList.toggle('is-active', activo);
            t.setAttribute('aria-selected', activo);
        });
        document.querySelectorAll('[data-tabcontent]').forEach(c => { c.hidden = c.dataset.tabcontent !== tab.dataset.tab; });
    }));

    document.querySelectorAll('.popup-hitbox[data-if]').forEach(hit => hit.addEventListener('click', () => {
        const ruta = hit.dataset.if;
        document.querySelectorAll('.popup-panel[data-route]').forEach(p => {
            p.hidden = p.dataset.route !== ruta || !p.hidden;
        });
    }));
})();
