// Client-side paging for .js-datatable tables when DataTables is not loaded: window.PaginacionUnificada.refrescar(table).
(function () {
    'use strict';
    const POR_PAGINA = 25;
    function refrescar(table) {
        if (window.jQuery && window.jQuery.fn.DataTable && window.jQuery.fn.DataTable.isDataTable(table)) return;
        const filas = [...table.tBodies[0].rows].filter(r => !r.classList.contains('pu-filtrada') && !r.classList.contains('pu-detalle'));
        const paginas = Math.max(1, Math.ceil(filas.length / POR_PAGINA));
        const pag = Math.min(table._puPagina || 1, paginas);
        table._puPagina = pag;
        [...table.tBodies[0].rows].forEach(r => { if (r.classList.contains('pu-filtrada')) r.hidden = true; });
        filas.forEach((r, i) => { r.hidden = Math.floor(i / POR_PAGINA) + 1 !== pag; });
        let nav = table._puNav;
        if (!nav) {
            nav = document.createElement('div');
            nav.className = 'pu-nav d-flex gap-2 align-items-center justify-content-end mt-2 small';
            (table.closest('.table-responsive') || table).after(nav);
            table._puNav = nav;
            nav.addEventListener('click', e => {
                const b = e.target.closest('[data-pag]'); if (!b) return;
                table._puPagina = parseInt(b.dataset.pag, 10);
                refrescar(table);
            });
        }
        nav.innerHTML = paginas <= 1 ? '' :
            `<button type="button" class="btn btn-sm btn-light border" data-pag="${pag - 1}" ${pag === 1 ? 'disabled' : ''}>‹</button>`
            + `<span>${pag} / ${paginas}</span>`
            + `<button type="button" class="btn btn-sm btn-light border" data-pag="${pag + 1}" ${pag === paginas ? 'disabled' : ''}>›</button>`;
    }
    window.PaginacionUnificada = { refrescar };
    document.addEventListener('DOMContentLoaded', () => document.querySelectorAll('table.js-datatable').forEach(refrescar));
})();
