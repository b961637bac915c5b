// Bridge pool admin page: tab switching and the pool summary from GET /api/admin/bridge-pool/pool.
// The server exposes no status/config/connections/admin-key endpoints, so those panels keep their placeholders.
(function () {
    'use strict';
    const $ = id => document.getElementById(id);
    const admin = $('poolAdminContainer');
    if (!admin) return;
    admin.style.display = '';

    document.querySelectorAll('.admin-tabs .tab-btn[data-tab]').forEach(b => b.addEventListener('click', () => {
        document.querySelectorAll('.admin-tabs .tab-btn').forEach(x => x.classList.toggle('active', x === b));
        document.querySelectorAll('.tab-content').forEach(c => c.classList.toggle('active', c.id === 'tab-' + b.dataset.tab));
    }));
    $('btnChangeKey')?.addEventListener('click', () => { $('formAdminKey').style.display = ''; $('headerButtons').style.display = 'none'; });
    $('btnCancelKey')?.addEventListener('click', () => { $('formAdminKey').style.display = 'none'; $('headerButtons').style.display = ''; });

    function alerta(texto, tipo) {
        $('alertArea').innerHTML = texto ? `<div class="alert alert-${tipo || 'info'} py-2">${texto.replace(/</g, '&lt;')}</div>` : '';
    }
    async function cargar() {
        try {
            const r = await fetch('/api/admin/bridge-pool/pool', { credentials: 'same-origin' });
            if (!r.ok) throw new Error(`HTTP ${r.status}`);
            const d = await r.json();
            const lista = Array.isArray(d) ? d : (d.empresas || []);
            $('poolStateValue').textContent = lista.length ? 'Activo' : 'Sin empresas';
            $('connInUse').textContent = String(lista.length);
            alerta('');
        } catch (e) {
            $('poolStateValue').textContent = 'No disponible';
            alerta('No se pudo consultar el pool: ' + e.message, 'warning');
        }
    }
    ['btnRefresh', 'btnRefreshStatus'].forEach(id => $(id)?.addEventListener('click', cargar));
    cargar();
})();
