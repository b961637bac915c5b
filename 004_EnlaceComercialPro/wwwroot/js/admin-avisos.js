// Portal notices admin: the edit button opens #addModalAv filled from its data-av JSON, the delete button
// removes the notice (DELETE /api/SynoBex/avisos-eliminar/{id}), the modal's save button stores it (POST /api/SynoBex/avisos-guardar).
(function () {
    'use strict';
    const modal = document.getElementById('addModalAv');
    if (!modal) return;
    const $ = id => document.getElementById(id);
    const editor = $('avEditor');
    editor.contentEditable = 'true';
    function token() { return document.querySelector('input[name="__RequestVerificationToken"]')?.value || ''; }
    function cerrar() { modal.classList.remove('open'); }
    let avId = 0;
    function abrir(av) {
        avId = av.Id || 0;
        $('txtTituloAv').value = av.Titulo || '';
        $('ddlPrioridadAv').value = String(av.Prioridad ?? 0);
        $('chkActivoAv').checked = !!av.Activo;
        editor.innerHTML = av.Contenido || '';
        modal.querySelector('.modal-title').textContent = av.Id ? 'Editar aviso' : 'Nuevo aviso';
        modal.classList.add('open');
    }
    $('cerrarAddAv').addEventListener('click', cerrar);
    $('cancelarAddAv').addEventListener('click', cerrar);
    $('guardarAddAv').addEventListener('click', async () => {
        const r = await fetch('/api/SynoBex/avisos-guardar', {
            method: 'POST', credentials: 'same-origin',
            headers: { 'Content-Type': 'application/json', 'RequestVerificationToken': token() },
            body: JSON.stringify({ Id: avId, Titulo: $('txtTituloAv').value, Contenido: editor.innerHTML,
                Prioridad: Number($('ddlPrioridadAv').value), Activo: $('chkActivoAv').checked })
        });
        const d = await r.json().catch(() => ({}));
        if (r.ok && d.success) location.reload();
        else alert(d.error || 'No se pudo guardar el aviso.');
    });
    modal.addEventListener('click', e => { if (e.target === modal) cerrar(); });
    document.getElementById('avEditorToolbar')?.addEventListener('click', e => {
        const b = e.target.closest('button');
        if (!b) return;
        const cmd = { 'ql-bold': 'bold', 'ql-italic': 'italic', 'ql-underline': 'underline' }[b.className];
        if (cmd) document.execCommand(cmd);
        else if (b.classList.contains('ql-list')) document.execCommand(b.value === 'ordered' ? 'insertOrderedList' : 'insertUnorderedList');
        else if (b.classList.contains('ql-link')) { const url = prompt('URL'); if (url) document.execCommand('createLink', false, url); }
    });
    document.addEventListener('click', async e => {
        const ed = e.target.closest('.cc-btn-edit[data-av]');
        if (ed) { try { abrir(JSON.parse(ed.dataset.av)); } catch { abrir({}); } return; }
        const del = e.target.closest('.cc-btn-del[data-av-id]');
        if (!del || !confirm(`¿Eliminar el aviso "${del.dataset.avTitulo}"?`)) return;
        const r = await fetch('/api/SynoBex/avisos-eliminar/' + encodeURIComponent(del.dataset.avId), {
            method: 'DELETE', credentials: 'same-origin', headers: { 'RequestVerificationToken': token() }
        });
        const d = await r.json().catch(() => ({}));
        if (r.ok && d.success) del.closest('li')?.remove();
        else alert(d.error || 'No se pudo eliminar el aviso.');
    });
})();
