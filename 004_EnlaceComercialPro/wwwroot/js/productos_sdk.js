// SDK/CAD products page: the disclaimer modal's "No mostrar este aviso de nuevo" box is remembered
// (localStorage hideSdkNotice, the key the page's own script uses) when the user accepts it.
(function () {
    'use strict';
    document.addEventListener('DOMContentLoaded', () => {
        const check = document.getElementById('disclaimerCheck');
        document.getElementById('btnAceptarModal')?.addEventListener('click', () => {
            if (!check?.checked) return;
            try { localStorage.setItem('hideSdkNotice', '1'); } catch (_) { /* storage blocked */ }
        });
    });
})();
