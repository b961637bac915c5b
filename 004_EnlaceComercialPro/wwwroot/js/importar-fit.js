// FIT import page: uploads the chosen file (#fitFile, field "archivo") to /nomina/importar-fit and shows the answer below the card.
(function () {
    'use strict';
    const input = document.getElementById('fitFile');
    if (!input) return;
    const card = input.closest('.np-card');
    const btn = card.querySelector('button.np-btn--primary');
    const salida = document.createElement('pre');
    salida.className = 'importar-fit-resultado small mt-3';
    salida.hidden = true;
    card.after(salida);

    btn.addEventListener('click', async () => {
        const file = input.files[0];
        if (!file) { input.focus(); return; }
        btn.disabled = true;
        const fd = new FormData();
        fd.append('archivo', file);
        const token = document.querySelector('input[name="__RequestVerificationToken"]')?.value;
        try {
            const r = await fetch('/nomina/importar-fit', {
                method: 'POST', credentials: 'same-origin', body: fd,
                headers: token ? { 'RequestVerificationToken': token } : {}
            });
            const texto = await r.text();
            let d; try { d = JSON.parse(texto); } catch { d = texto; }
            salida.textContent = typeof d === 'string' ? d : JSON.stringify(d, null, 2);
            salida.classList.toggle('text-danger', !r.ok);
        } catch (e) {
            salida.textContent = e.message;
            salida.classList.add('text-danger');
        } finally {
            salida.hidden = false;
            btn.disabled = false;
        }
    });
})();
