// Bank statement list: filter toggle, text/type filters over the rows, row detail, link to the reconciliation page.
document.addEventListener('DOMContentLoaded', () => {
    'use strict';
    const tabla = document.querySelector('table.js-datatable');
    const filtros = document.getElementById('filtrosListado');
    const texto = document.getElementById('filtroTexto');
    const tipo = document.getElementById('filtroTipo');
    if (!tabla) return;
    const filas = [...tabla.tBodies[0].rows].filter(r => r.cells.length > 1);

    document.querySelector('.js-toggle-filtros')?.addEventListener('click', () => filtros?.classList.toggle('d-none'));

    function filtrar() {
        const q = (texto?.value || '').trim().toLowerCase();
        const t = tipo?.value || 'todos';
        filas.forEach(r => {
            const cargo = r.cells[5]?.textContent.trim() !== '';
            const abono = r.cells[6]?.textContent.trim() !== '';
            const ok = (!q || r.textContent.toLowerCase().includes(q))
                && (t === 'todos' || (t === 'abono' && abono) || (t === 'cargo' && cargo));
            r.classList.toggle('pu-filtrada', !ok);
            r.hidden = !ok;
            if (!ok && r._detalle) { r._detalle.remove(); r._detalle = null; }
        });
        window.PaginacionUnificada?.refrescar(tabla);
    }
    texto?.addEventListener('input', filtrar);
    tipo?.addEventListener('change', filtrar);

    tabla.addEventListener('click', e => {
        const det = e.target.closest('.js-detalle');
        if (det) {
            e.preventDefault();
            const r = det.closest('tr');
            if (r._detalle) { r._detalle.remove(); r._detalle = null; return; }
            const heads = [...tabla.tHead.rows[0].cells].map(c => c.textContent.trim());
            const d = document.createElement('tr');
            d.className = 'pu-detalle';
            d.innerHTML = `<td colspan="${r.cells.length}" class="bg-light small"></td>`;
            d.cells[0].innerHTML = [...r.cells].slice(0, -1).map((c, i) => {
                const full = c.querySelector('[title]')?.getAttribute('title') || c.textContent.trim();
                return `<div><strong>${heads[i]}:</strong> ${full.replace(/[&<>]/g, ch => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;' }[ch]))}</div>`;
            }).join('');
            r.after(d);
            r._detalle = d;
            return;
        }
        if (e.target.closest('.js-match-banco')) {
            e.preventDefault();
            location.href = '/Finanzas/ConciliarEstado';
        }
    });
});
