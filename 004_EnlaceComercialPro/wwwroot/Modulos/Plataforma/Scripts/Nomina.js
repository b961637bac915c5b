// Company header (_EmpresasEncabezado): chip filter, and a chip click posts its data-db through the header's form.
(function () {
    'use strict';
    document.querySelectorAll('[data-empnom]').forEach(root => {
        const form = root.querySelector('form[method="post"]');
        const filtro = root.querySelector('.emp-nom-chipfilter');
        filtro?.addEventListener('input', () => {
            const q = filtro.value.trim().toLowerCase();
            root.querySelectorAll('.emp-nom-chip').forEach(c => { c.hidden = q !== '' && !c.textContent.toLowerCase().includes(q); });
        });
        root.addEventListener('click', e => {
            const chip = e.target.closest('.emp-nom-chip[data-db]');
            if (!chip || !form) return;
            e.preventDefault();
            if (chip.classList.contains('active')) return;
            const inp = document.createElement('input');
            inp.type = 'hidden';
            inp.name = 'db';
            inp.value = chip.dataset.db;
            form.appendChild(inp);
            form.submit();
        });
    });
})();
