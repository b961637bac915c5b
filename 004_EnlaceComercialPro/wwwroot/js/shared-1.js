// Module tabs shared by the Britevex pages: window.EC_openModule(name) marks the tab of that module active
// and shows its panel (#module-<name>) when the page has one.
(function () {
    'use strict';
    window.EC_openModule = function (nombre) {
        const destino = 'module-' + String(nombre).toLowerCase();
        document.querySelectorAll('.tab-btn[data-target]').forEach(b => {
            const activo = b.dataset.target === destino;
            b.classList.toggle('active', activo);
            const panel = document.getElementById(b.dataset.target);
            if (panel) panel.hidden = !activo;
        });
    };
})();
