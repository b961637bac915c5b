// Account security page: password rules and eye toggles, TOTP modal (setup page /Account/Totp/Setup,
// confirm POST /Account/Totp/Setup/Confirm), recovery-codes modal and the e-mail request panel.
(function () {
    'use strict';
    const $ = id => document.getElementById(id);
    const show = (el, on) => el && el.classList.toggle('hidden', !on);

    function mensaje(texto, ok) {
        show($('sg-error'), !ok); show($('sg-success'), ok);
        $(ok ? 'sg-success' : 'sg-error').textContent = texto;
    }

    // ---- password
    document.querySelectorAll('.eye-btn[data-target]').forEach(b => b.addEventListener('click', () => {
        const inp = $(b.dataset.target);
        inp.type = inp.type === 'password' ? 'text' : 'password';
    }));
    const nueva = $('sg-pwd-new');
    function reglas() {
        const v = nueva?.value || '';
        const r = { 'rule-len': v.length >= 8, 'rule-letter': /[A-Za-z]/.test(v), 'rule-digit': /\d/.test(v) };
        Object.entries(r).forEach(([c, ok]) => document.querySelector('.' + c)?.classList.toggle('text-emerald-400', ok));
        return Object.values(r).every(Boolean);
    }
    nueva?.addEventListener('input', reglas);
    $('sg-pwd-form')?.addEventListener('submit', e => {
        e.preventDefault();
        if (!reglas()) { mensaje('La nueva contraseña no cumple las reglas.', false); return; }
        if (nueva.value !== $('sg-pwd-confirm').value) { mensaje('Las contraseñas no coinciden.', false); return; }
        if ($('sg-pwd-mode')?.value === 'change' && !$('sg-pwd-current').value) { mensaje('Ingresa tu contraseña actual.', false); return; }
        mensaje('El cambio de contraseña desde esta página no está disponible en este servidor.', false);
    });

    // ---- TOTP
    const totpModal = $('sg-totp-modal');
    function paso(n) { [1, 2, 3].forEach(i => show($('sg-totp-step-' + i), i === n)); }
    window.sgStartTotp = function () {
        if (totpModal.classList.contains('hidden')) { paso(1); show($('sg-totp-err'), false); show(totpModal, true); return; }
        location.href = '/Account/Totp/Setup';
    };
    window.sgCloseTotp = function () { show(totpModal, false); };
    window.sgConfirmTotp = async function () {
        const codigo = ($('sg-totp-code').value || '').trim();
        if (!/^\d{6}$/.test(codigo)) { $('sg-totp-err').textContent = 'Código de 6 dígitos requerido.'; show($('sg-totp-err'), true); return; }
        const fd = new FormData();
        fd.append('codigo', codigo);
        fd.append('__RequestVerificationToken', document.querySelector('input[name="__RequestVerificationToken"]')?.value || '');
        const resp = await fetch('/Account/Totp/Setup/Confirm', { method: 'POST', body: fd, credentials: 'same-origin' });
        location.href = resp.url || '/Account/Security';
    };
    $('sg-totp-close-final')?.addEventListener('click', window.sgCloseTotp);

    // ---- recovery codes
    const bcModal = $('sg-bc-modal');
    window.sgHideBackupPanel = function () { show(bcModal, false); };
    function codigos() { return [...document.querySelectorAll('#sg-bc-codes li')].map(li => li.textContent.trim()).join('\n'); }
    $('sg-bc-copy')?.addEventListener('click', () => navigator.clipboard?.writeText(codigos()));
    $('sg-bc-download-txt')?.addEventListener('click', () => {
        const a = document.createElement('a');
        a.href = URL.createObjectURL(new Blob([codigos()], { type: 'text/plain' }));
        a.download = 'codigos-recuperacion.txt';
        a.click();
    });

    // ---- e-mail request panel
    const panel = $('sg-email-request-panel');
    $('sg-email-request-btn')?.addEventListener('click', () => show(panel, true));
    ['sg-email-request-close', 'sg-email-cancel'].forEach(id => $(id)?.addEventListener('click', () => show(panel, false)));
    $('sg-email-new')?.addEventListener('input', e => { e.target.value = e.target.value.toLowerCase(); });
    if ($('sg-email-text')) $('sg-email-text').textContent = 'Sin solicitudes';
    document.querySelector('[data-totp-pending]')?.dataset.totpPending && window.sgStartTotp();
})();
