// Payroll history page support: window.AppConfig (antiforgery headers, DataTables defaults) and window.Toast.
(function () {
    'use strict';
    function token() { return document.querySelector('input[name="__RequestVerificationToken"]')?.value || ''; }
    window.AppConfig = window.AppConfig || {
        antiforgery: {
            getHeaders: () => ({ 'RequestVerificationToken': token() }),
            getJsonHeaders: () => ({ 'RequestVerificationToken': token(), 'Content-Type': 'application/json' })
        },
        getDataTableConfig: opts => Object.assign({
            processing: true,
            pageLength: 25,
            order: [],
            language: { url: 'https://cdn.datatables.net/plug-ins/1.13.6/i18n/es-ES.json' }
        }, opts)
    };
    if (!window.Toast) {
        const mostrar = (texto, tipo) => {
            const el = document.createElement('div');
            el.className = `alert alert-${tipo} position-fixed bottom-0 end-0 m-3 shadow`;
            el.style.zIndex = 2000;
            el.textContent = texto;
            document.body.appendChild(el);
            setTimeout(() => el.remove(), 4000);
        };
        window.Toast = { success: t => mostrar(t, 'success'), error: t => mostrar(t, 'danger'), info: t => mostrar(t, 'info') };
    }
})();
