// Accounts payable: loads /api/compras-flujo/cxp and fills the summary, scheduled invoices, supplier ageing
// (click a supplier to list its invoices), overdue invoices (with search) and the accumulated calendar.
(function () {
    'use strict';
    const $ = id => document.getElementById(id);
    let datos = null, proveedorSel = null;
    function esc(s) { return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c])); }
    function m(v) { return Number(v || 0).toLocaleString('es-MX', { style: 'currency', currency: 'MXN' }); }
    function tabla(id, cols, filas) {
        $(id).innerHTML = `<thead><tr>${cols.map(c => `<th>${c[0]}</th>`).join('')}</tr></thead><tbody>`
            + (filas.length ? filas.map(f => `<tr${f.__attr || ''}>${cols.map(c => `<td>${c[1](f)}</td>`).join('')}</tr>`).join('')
                : `<tr><td colspan="${cols.length}" class="text-muted">Sin registros</td></tr>`) + '</tbody>';
    }
    const colsFactura = [['Folio', f => esc(f.folio)], ['Tipo', f => esc(f.tipo)], ['Proveedor', f => esc(f.proveedor)],
        ['Vence', f => esc(f.vence)], ['Pago', f => esc(f.fechaPago)], ['Días venc.', f => f.diasVencido],
        ['Saldo', f => m(f.saldo)], ['Autorizada', f => f.autorizada ? 'Sí' : 'No']];

    function pintar() {
        const k = datos.kpis;
        $('resumen').innerHTML = `Corte ${esc(datos.corte)} · Por pagar ${m(k.totalPorPagar)} (${k.facturas} facturas, ${k.proveedores} proveedores) · `
            + `Vencido ${m(k.vencido)} · Por vencer 7 días ${m(k.porVencer7)} · Autorizado ${m(k.autorizadoPorPagar)}`;
        const programadas = datos.facturas.filter(f => f.diasVencido <= 0 && (!proveedorSel || f.proveedorId === proveedorSel));
        tabla('tablaCxP', colsFactura, programadas);
        tabla('tablaEdoActual', [['Proveedor', p => esc(p.proveedor)], ['RFC', p => esc(p.rfc)], ['Por vencer', p => m(p.porVencer)],
            ['1-30', p => m(p.d1_30)], ['31-60', p => m(p.d31_60)], ['61-90', p => m(p.d61_90)], ['+90', p => m(p.d90)], ['Total', p => m(p.total)]],
            datos.antiguedad.map(p => Object.assign({ __attr: ` data-prov="${esc(p.proveedorId)}" class="${p.proveedorId === proveedorSel ? 'table-active' : ''}" style="cursor:pointer"` }, p)));
        const q = ($('txtBuscarV')?.value || '').trim().toLowerCase();
        tabla('tablaVencidos', colsFactura, datos.facturas.filter(f => f.diasVencido > 0
            && (!q || `${f.proveedor} ${f.folio}`.toLowerCase().includes(q))));
        tabla('tablaVencidosAcum', [['Periodo', c => esc(c.etiqueta)], ['Facturas', c => c.facturas], ['Monto', c => m(c.monto)], ['Acumulado', c => m(c.acumulado)]], datos.calendario);
    }
    $('tablaEdoActual')?.addEventListener('click', e => {
        const tr = e.target.closest('tr[data-prov]');
        if (!tr) return;
        proveedorSel = proveedorSel === tr.dataset.prov ? null : tr.dataset.prov;
        pintar();
    });
    $('txtBuscarV')?.addEventListener('input', () => datos && pintar());
    window.sendSignal = function (categoria) {
        // The CxP data carries no category, so a pill only marks itself as the active one.
        document.querySelectorAll('button[onclick^="sendSignal"]').forEach(b =>
            b.classList.toggle('active', b.getAttribute('onclick').includes(`'${categoria}'`)));
    };
    fetch('/api/compras-flujo/cxp', { credentials: 'same-origin' })
        .then(r => r.json())
        .then(d => {
            if (!d.ok) throw new Error(d.error || 'Sin datos');
            d.antiguedad.forEach(p => { p.proveedorId = String(p.proveedorId); });
            d.facturas.forEach(f => { f.proveedorId = String(f.proveedorId); });
            datos = d;
            pintar();
        })
        .catch(e => { $('resumen').textContent = 'No se pudo consultar cuentas por pagar: ' + e.message; });
})();
