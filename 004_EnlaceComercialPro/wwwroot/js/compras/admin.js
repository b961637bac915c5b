// Purchasing admin: tabs (switchTab), dashboard counters (/api/compras-flujo/dashboard), the request inbox and
// the follow-up list (/api/compras-flujo/solicitudes) with their filters, CSV export and the report toggles.
(function () {
    'use strict';
    const C = window.Compras;
    const $ = id => document.getElementById(id);
    let solicitudes = [];

    window.switchTab = function (id, btn) {
        document.querySelectorAll('.tab-content').forEach(t => t.classList.toggle('active', t.id === id));
        document.querySelectorAll('.tab-btn').forEach(b => b.classList.toggle('active', b === btn));
    };

    const folio = s => C.campo(s, 'folio', 'noCompra', 'id', 'idSolicitud');
    const proveedor = s => C.campo(s, 'proveedor', 'proveedorNombre', 'razonSocial');
    const estado = s => String(C.campo(s, 'estadoOc', 'estado', 'estatus'));
    const fechaDe = s => new Date(C.campo(s, 'fecha', 'fechaSolicitud', 'fechaCreacion') || 0);
    function filtrar(pref) {
        const q = ($(pref + '-filter-search').value || '').trim().toLowerCase();
        const ord = $(pref + '-filter-ord').value, dias = $(pref + '-filter-dias').value, bloque = $(pref + '-filter-bloque').value;
        const limite = { hoy: 1, semana: 7, mes: 30 }[dias];
        const ahora = Date.now();
        return solicitudes.filter(s => {
            const edad = (ahora - fechaDe(s)) / 864e5;
            return (!q || JSON.stringify(s).toLowerCase().includes(q))
                && (!ord || estado(s).toLowerCase().includes(ord))
                && (!bloque || String(C.campo(s, 'bloque')).toLowerCase() === bloque.toLowerCase())
                && (!dias || (dias === 'viejo' ? edad > 30 : edad <= limite));
        });
    }
    function pintar(pref, tbodyId, resumenId) {
        const filas = filtrar(pref);
        $(tbodyId).innerHTML = filas.length ? filas.map((s, i) => `<tr><td>${i + 1}</td><td>${C.esc(folio(s))}<br><small class="text-muted">${C.esc(C.campo(s, 'asunto', 'descripcion'))}</small></td>`
            + `<td>${C.esc(proveedor(s))}</td><td>${C.esc(estado(s))}</td><td class="text-end">${C.fecha(C.campo(s, 'fecha', 'fechaSolicitud', 'fechaCreacion'))}</td></tr>`).join('')
            : '<tr><td colspan="5" class="empty-state-cell">Sin registros.</td></tr>';
        $(resumenId).textContent = `${filas.length} registros`;
        return filas;
    }
    window.filtrarBandeja = () => pintar('bandeja', 'bandeja-tabla', 'bandeja-resumen-items');
    window.supervisionFilterChanged = () => pintar('sup', 'supervision-tabla', 'supervision-resumen-items');
    function limpiar(pref, fn) {
        ['filter-search', 'filter-ord', 'filter-dias', 'filter-bloque'].forEach(k => { const el = $(`${pref}-${k}`); if (el) el.value = ''; });
        fn();
    }
    window.limpiarFiltrosBandeja = () => limpiar('bandeja', window.filtrarBandeja);
    window.limpiarFiltrosSupervision = () => limpiar('sup', window.supervisionFilterChanged);
    $('bandeja-filter-search')?.addEventListener('input', window.filtrarBandeja);
    $('sup-filter-search')?.addEventListener('input', window.supervisionFilterChanged);

    window.descargarReporte = function () {
        C.descargarCsv('solicitudes', [['Solicitud', 'Proveedor', 'Estado', 'Fecha']]
            .concat(filtrar('bandeja').map(s => [folio(s), proveedor(s), estado(s), C.fecha(C.campo(s, 'fecha', 'fechaSolicitud', 'fechaCreacion'))])));
    };
    window.abrirModalCrearPedidoAdmin = () => alert('La captura de solicitudes no está disponible en esta pantalla.');
    window.toggleDuplicados = () => { $('rep-dup-body').classList.toggle('d-none'); };
    window.toggleMapeos = () => { $('rep-mapeos-body').classList.toggle('d-none'); };

    C.getJson('/api/compras-flujo/dashboard').then(d => {
        $('dash-stat-pendientes').textContent = d.pendientes ?? 0;
        $('dash-stat-alertas').textContent = (d.rechazadosCfdi ?? 0) + (d.rechazadosDocs ?? 0);
        $('last-update').textContent = new Date().toLocaleTimeString('es-MX', { hour: '2-digit', minute: '2-digit' });
    }).catch(() => { $('last-update').textContent = 'sin datos'; });
    C.getJson('/api/compras-flujo/solicitudes').then(d => {
        solicitudes = d.data || [];
        window.filtrarBandeja();
        window.supervisionFilterChanged();
    }).catch(e => { $('bandeja-resumen-items').textContent = 'No se pudieron cargar las solicitudes: ' + e.message; });
})();
