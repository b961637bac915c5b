// Vista 360: clicking a node (.det360-node[data-nodo]) marks every node of that area and shows the panel.
(function () {
    'use strict';
    const panel = document.getElementById('det360-panel');
    const nodo = document.getElementById('det360-nodo');
    if (!panel || !nodo) return;
    document.addEventListener('click', ev => {
        const el = ev.target.closest('.det360-node[data-nodo]');
        if (!el) return;
        const clave = el.dataset.nodo;
        const repetido = nodo.value === clave;
        nodo.value = repetido ? '' : clave;
        document.querySelectorAll('.det360-node').forEach(n => n.classList.toggle('det360-activo', !repetido && n.dataset.nodo === clave));
        panel.hidden = repetido;
    });
})();
