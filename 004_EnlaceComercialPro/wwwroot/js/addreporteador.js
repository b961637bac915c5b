// Period picker: reloads the page for the chosen month (?anio=&mes=).
(function () {
    'use strict';
    const periodo = document.getElementById('periodo');
    if (!periodo) return;
    periodo.addEventListener('change', () => {
        const [anio, mes] = (periodo.value || '').split('-');
        if (!anio || !mes) return;
        const url = new URL(location.href);
        url.searchParams.set('anio', anio);
        url.searchParams.set('mes', String(parseInt(mes, 10)));
        location.href = url.toString();
    });
})();
