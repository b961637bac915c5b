// Customer invoices (Britevex): loads /api/EnlaceComercialPro/facturas-britevex for the date and client filters,
// filters by serie/folio/text/status on the page, fills #britevex-doc-tbody and the subtotal row, select all/none.
(function () {
    'use strict';
    const $ = id => document.getElementById(id);
    const tbody = $('britevex-doc-tbody');
    if (!tbody) return;
    let docs = [];
    function esc(s) { return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c])); }
    function m(v) { return Number(v || 0).toLocaleString('es-MX', { style: 'currency', currency: 'MXN' }); }
    function msg(t) { $('britevex-card-msg').textContent = t; }
    function rango() {
        const y = $('fecha-year-input').value.trim(), mo = $('fecha-month-input').value.trim(), d = $('fecha-day-input').value.trim();
        if (!/^\d{4}$/.test(y)) return {};
        if (!mo) return { inicio: `${y}-01-01`, fin: `${y}-12-31` };
        const mm = mo.padStart(2, '0');
        if (!d) return { inicio: `${y}-${mm}-01`, fin: new Date(+y, +mo, 0).toISOString().slice(0, 10) };
        const f = `${y}-${mm}-${d.padStart(2, '0')}`;
        return { inicio: f, fin: f };
    }
    async function cargar() {
        msg('Consultando facturas...');
        const qs = new URLSearchParams(rango());
        const cliente = $('client-search-input').value.trim();
        if (cliente) qs.set('cliente', cliente);
        try {
            const r = await fetch('/api/EnlaceComercialPro/facturas-britevex?' + qs, { credentials: 'same-origin' });
            const d = await r.json();
            if (!r.ok) throw new Error(d.error || `HTTP ${r.status}`);
            docs = Array.isArray(d) ? d : (d.data || d.facturas || []);
            pintar();
        } catch (e) {
            docs = [];
            pintar();
            msg('No se pudieron consultar las facturas: ' + e.message);
        }
    }
    function visibles() {
        const serie = $('serie-input').value.trim().toLowerCase(), folio = $('folio-input').value.trim().toLowerCase();
        const texto = $('busqueda_general_descripcion').value.trim().toLowerCase();
        const pend = $('status_select_hidden').value === 'pendientes';
        return docs.filter(x => (!serie || String(x.folio).toLowerCase().startsWith(serie))
            && (!folio || String(x.folio).toLowerCase().includes(folio))
            && (!texto || `${x.concepto} ${x.cliente}`.toLowerCase().includes(texto))
            && (!pend || Number(x.saldo) > 0));
    }
    function pintar() {
        const rows = visibles();
        tbody.innerHTML = rows.map(x => `<tr data-id="${esc(x.id)}">
            <td class="text-center"><input type="checkbox" class="britevex-sel"></td><td></td><td></td><td>${esc(String(x.fecha).slice(0, 10))}</td>
            <td>${esc(x.cliente)}</td><td>${esc(x.estatus)}</td><td>${esc(x.folio)}</td><td>${esc(x.concepto)}</td>
            <td class="text-right">${m(x.subtotal)}</td><td class="text-right">${m(0)}</td><td class="text-right">${m(x.iva)}</td><td class="text-right">${m(x.total)}</td></tr>`).join('');
        const suma = k => rows.reduce((a, x) => a + Number(x[k] || 0), 0);
        $('summary-sub').textContent = m(suma('subtotal'));
        $('summary-desc').textContent = m(0);
        $('summary-iva').textContent = m(suma('iva'));
        $('summary-total').textContent = m(suma('total'));
        $('britevex-doc-foot').classList.toggle('hidden', !rows.length);
        $('britevex-page-info').textContent = `${rows.length} documentos`;
        msg(rows.length ? '' : 'Sin documentos para los filtros.');
    }
    ['serie-input', 'folio-input', 'busqueda_general_descripcion'].forEach(id => $(id)?.addEventListener('input', pintar));
    ['fecha-year-input', 'fecha-month-input', 'fecha-day-input', 'client-search-input'].forEach(id =>
        $(id)?.addEventListener('keydown', e => { if (e.key === 'Enter') { e.preventDefault(); cargar(); } }));
    $('status_all_btn')?.addEventListener('click', e => { e.preventDefault(); $('status_select_hidden').value = ''; estado(e.currentTarget); });
    $('status_pendientes_btn')?.addEventListener('click', e => { e.preventDefault(); $('status_select_hidden').value = 'pendientes'; estado(e.currentTarget); });
    function estado(b) { document.querySelectorAll('#status_select .status-btn').forEach(x => x.classList.toggle('is-active', x === b)); pintar(); }
    $('britevex-refresh-btn')?.addEventListener('click', e => { e.preventDefault(); cargar(); });
    $('britevex-reset-btn')?.addEventListener('click', e => {
        e.preventDefault();
        $('britevex-control-panel').querySelectorAll('input[type="text"]').forEach(i => { i.value = ''; });
        $('status_select_hidden').value = '';
        cargar();
    });
    $('britevex-form')?.addEventListener('submit', e => { e.preventDefault(); cargar(); });
    $('britevex-select-all')?.addEventListener('change', e => tbody.querySelectorAll('.britevex-sel').forEach(c => { c.checked = e.target.checked; }));
    $('britevex-deselect-all')?.addEventListener('click', e => { e.preventDefault(); tbody.querySelectorAll('.britevex-sel').forEach(c => { c.checked = false; }); });
    cargar();
})();
