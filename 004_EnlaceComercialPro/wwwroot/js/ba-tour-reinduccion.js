// Guide for the commercial configuration page: window.baCfgDiasEmpresaComercialMostrarGuia(), called by the
// "guía" button, walks the three unit tabs in order and scrolls to each.
(function () {
    'use strict';
    window.baCfgDiasEmpresaComercialMostrarGuia = function () {
        const tabs = [...document.querySelectorAll('[id^="ba-cfg-unids-tab-"]')];
        let i = 0;
        (function paso() {
            if (i >= tabs.length) return;
            tabs[i].click();
            tabs[i].scrollIntoView({ behavior: 'smooth', block: 'center' });
            i++;
            if (i < tabs.length && confirm('Siguiente sección de la guía?')) paso();
        })();
    };
})();
