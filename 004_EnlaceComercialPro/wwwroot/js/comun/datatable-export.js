// Adds an "Exportar CSV" button above each .js-datatable; columns marked .export-false are left out.
document.addEventListener('DOMContentLoaded', () => {
    'use strict';
    function csv(v) { return '"' + String(v).replace(/\s+/g, ' ').trim().replace(/"/g, '""') + '"'; }
    document.querySelectorAll('table.js-datatable').forEach(t => {
        const heads = [...t.tHead.rows[0].cells];
        const cols = heads.map((h, i) => h.classList.contains('export-false') ? -1 : i).filter(i => i >= 0);
        const btn = document.createElement('button');
        btn.type = 'button';
        btn.className = 'btn btn-sm btn-light border mb-2';
        btn.textContent = 'Exportar CSV';
        (t.closest('.table-responsive') || t).before(btn);
        btn.addEventListener('click', () => {
            const filas = [...t.tBodies[0].rows].filter(r => !r.classList.contains('pu-filtrada') && !r.classList.contains('pu-detalle') && r.cells.length === heads.length);
            const lineas = [cols.map(i => csv(heads[i].textContent)).join(',')]
                .concat(filas.map(r => cols.map(i => csv(r.cells[i].textContent)).join(',')));
            const a = document.createElement('a');
            a.href = URL.createObjectURL(new Blob(['\ufeff' + lineas.join('\r\n')], { type: 'text/csv;charset=utf-8' }));
            a.download = (document.title || 'export') + '.csv';
            a.click();
            URL.revokeObjectURL(a.href);
        });
    });
});
