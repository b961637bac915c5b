// Bulk tools page: the parts the markup drives on its own — ERP file pick/drop (#fileErp) with its name,
// the versions modal file list (#inputUploadVersiones), copy buttons for the SQL result, and modal open/close.
// The server exposes no endpoint for the formula/SQL/stock operations, so those buttons report that.
(function () {
    'use strict';
    const $ = id => document.getElementById(id);
    if (!$('app')) return;
    function modal(id, abrir) {
        const el = $(id);
        if (!el) return;
        if (window.bootstrap) { bootstrap.Modal.getOrCreateInstance(el)[abrir ? 'show' : 'hide'](); return; }
        el.style.display = abrir ? 'block' : 'none';
        el.classList.toggle('show', abrir);
    }
    document.querySelectorAll('[data-bs-dismiss="modal"]').forEach(b => b.addEventListener('click', () => {
        const m = b.closest('[id^="modal"]');
        if (m && !window.bootstrap) modal(m.id, false);
    }));

    // ERP file
    const drop = $('dropAreaWrapper'), fileErp = $('fileErp');
    const nombre = () => { $('fileNameErp').textContent = fileErp.files[0]?.name || 'Ningún archivo de ERP seleccionado'; };
    drop?.addEventListener('click', () => fileErp.click());
    drop?.addEventListener('dragover', e => { e.preventDefault(); drop.classList.add('activa'); });
    drop?.addEventListener('dragleave', () => drop.classList.remove('activa'));
    drop?.addEventListener('drop', e => { e.preventDefault(); drop.classList.remove('activa'); fileErp.files = e.dataTransfer.files; nombre(); });
    fileErp?.addEventListener('change', nombre);

    // versions modal
    const inp = $('inputUploadVersiones');
    function lista() {
        const files = [...(inp.files || [])];
        $('conteoArchivos').textContent = files.length;
        $('ulVersionesLog').innerHTML = files.map(f => `<div class="list-group-item small">${f.name.replace(/</g, '&lt;')}</div>`).join('');
        $('listaNombresVersiones').classList.toggle('d-none', !files.length);
        $('placeholderVersiones').classList.toggle('d-none', !!files.length);
    }
    $('btnImportarVersiones')?.addEventListener('click', () => modal('modalVersiones', true));
    inp?.addEventListener('change', lista);
    $('btnLimpiarArchivos')?.addEventListener('click', () => { inp.value = ''; lista(); });

    // SQL result copy
    const copiar = () => {
        const t = $('txtSqlResult');
        navigator.clipboard?.writeText(t.value);
    };
    $('btnCopiarSQL')?.addEventListener('click', copiar);
    $('btnCopiarSQLExcel')?.addEventListener('click', copiar);

    const sinServicio = () => alert('Esta operación no está disponible en este servidor.');
    ['btnGenerarFormulas', 'btnDescargarMasivo', 'btnProcesarStock', 'btnConfirmarVersiones', 'btnLoginPro'].forEach(id => $(id)?.addEventListener('click', sinServicio));
})();
