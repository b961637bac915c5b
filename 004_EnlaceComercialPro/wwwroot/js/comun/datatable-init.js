// Turns .js-datatable tables into DataTables when jQuery DataTables is on the page (columns .sorter-false not sortable).
document.addEventListener('DOMContentLoaded', () => {
    'use strict';
    const $ = window.jQuery;
    if (!$ || !$.fn.DataTable) return;
    document.querySelectorAll('table.js-datatable').forEach(t => {
        if (t.tBodies[0].querySelector('td[colspan]')) return;
        t._puNav?.remove();
        [...t.tBodies[0].rows].forEach(r => { r.hidden = false; });
        $(t).DataTable({
            pageLength: 25,
            order: [],
            columnDefs: [{ targets: 'sorter-false', orderable: false }],
            language: { url: 'https://cdn.datatables.net/plug-ins/1.13.6/i18n/es-ES.json' }
        });
    });
});
