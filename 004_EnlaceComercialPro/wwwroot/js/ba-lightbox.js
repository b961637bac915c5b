// Lightbox: clicking an image with .ba-lb-trigger shows it enlarged over the page; a click closes it.
(function () {
    'use strict';
    const capa = document.createElement('div');
    capa.className = 'ba-lightbox';
    capa.hidden = true;
    capa.innerHTML = '<img alt="">';
    document.body.appendChild(capa);
    capa.addEventListener('click', () => { capa.hidden = true; });
    document.addEventListener('keydown', e => { if (e.key === 'Escape') capa.hidden = true; });
    document.addEventListener('click', e => {
        const img = e.target.closest('img.ba-lb-trigger');
        if (!img) return;
        capa.querySelector('img').src = img.currentSrc || img.src;
        capa.querySelector('img').alt = img.alt;
        capa.hidden = false;
    });
})();
