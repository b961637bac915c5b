// Client dashboard: the period picker (#periodoTablero) reloads the page for that month (?anio=&mes=),
// and the "top clients" order select sorts the .top-client-row list by amount or by name.
(function () {
    'use strict';
    const periodo = document.getElementById('periodoTablero');
    periodo?.addEventListener('change', () => {
        const [anio, mes] = (periodo.value || '').split('-');
        if (!anio || !mes) return;
        const url = new URL(location.href);
        url.searchParams.set('anio', anio);
        url.searchParams.set('mes', String(parseInt(mes, 10)));
        location.href = url.toString();
    });
    const orden = document.getElementById('topClientesOrdenInline');
    orden?.addEventListener('change', () => {
        const filas = [...document.querySelectorAll('.top-client-row')];
        if (!filas.length) return;
        const cont = filas[0].parentNode;
        const nombre = r => r.querySelector('span')?.textContent.trim() || '';
        const valor = r => parseFloat(r.querySelector('progress')?.getAttribute('value')) || 0;
        filas.sort(orden.value === 'NomYCorto' ? (a, b) => nombre(a).localeCompare(nombre(b), 'es') : (a, b) => valor(b) - valor(a))
            .forEach(r => cont.appendChild(r));
    });
})();
