// Supplier price list: loads suppliers and master lists from the URLs in #alsaTroDocsConfig, searches the
// catalogue (Enter / Buscar), pages the grid (#alsaTroPageSize) and filters it with the cart search box.
(function () {
    'use strict';
    const C = window.ComprasController;
    const cfg = C.config('alsaTroDocsConfig');
    const $ = id => document.getElementById(id);
    const tbody = $('alsaTroCatalogoTable')?.tBodies[0] || $('alsaTroCatalogoTable')?.createTBody();
    if (!tbody) return;
    let filas = [], pagina = 1;
    const val = (o, ...k) => { for (const n of k) { if (o[n] != null) return o[n]; } return ''; };
    function aviso(t) { $('alsaTroResumenTexto').textContent = t; }
    function lista(d) { return Array.isArray(d) ? d : (d.data || d.rows || d.items || d.lista || []); }
    function opciones(sel, rows, vacio) {
        sel.innerHTML = `<option value="">${vacio}</option>` + rows.map(r => {
            const id = val(r, 'id', 'Id', 'clave', 'Clave', 'codigo');
            return `<option value="${C.esc(id)}">${C.esc(val(r, 'nombre', 'Nombre', 'descripcion', 'Descripcion') || id)}</option>`;
        }).join('');
    }
    function pintar() {
        const q = ($('alsaTroCarritoSearch').value || '').trim().toLowerCase();
        const vis = filas.filter(f => !q || `${val(f, 'son', 'Son', 'codigo')} ${val(f, 'descripcion', 'Descripcion')}`.toLowerCase().includes(q));
        const tam = parseInt($('alsaTroPageSize').value, 10) || 100;
        const paginas = Math.max(1, Math.ceil(vis.length / tam));
        pagina = Math.min(pagina, paginas);
        const ini = (pagina - 1) * tam, fin = Math.min(vis.length, ini + tam);
        tbody.innerHTML = vis.slice(ini, fin).map(f => `<tr>
            <td>${C.esc(val(f, 'estatus', 'Estatus'))}</td><td>${C.esc(val(f, 'son', 'Son', 'codigo'))}</td>
            <td>${C.esc(val(f, 'descripcion', 'Descripcion'))}</td><td>${C.esc(val(f, 'compras', 'Compras'))}</td>
            <td>${C.money(val(f, 'costo', 'Costo'))}</td><td>${C.money(val(f, 'iva', 'montoIva', 'MontoIva'))}</td>
            <td>${C.esc(val(f, 'cantidad', 'Cantidad'))}</td></tr>`).join('') || '<tr><td colspan="7" class="text-muted">Sin resultados</td></tr>';
        $('alsaTroResultadosTexto').textContent = `${vis.length} resultados`;
        $('alsaTroGridRangoTexto').textContent = `${vis.length ? ini + 1 : 0} de ${vis.length}`;
        $('alsaTroPaginacionTexto').textContent = `Mostrando ${vis.length ? ini + 1 : 0} al ${fin} de ${vis.length} filas`;
    }
    async function buscar() {
        const proveedor = $('alsaTroProveedor').value;
        if (!proveedor) { aviso('Selecciona proveedor para iniciar.'); return; }
        aviso('Consultando catálogo...');
        try {
            filas = lista(await C.getJson(cfg.consultarCatalogo, { proveedor, lista: $('alsaTroListaMaestra').value, texto: $('alsaTroBuscar').value.trim() }));
            pagina = 1;
            pintar();
            aviso(`${filas.length} productos del proveedor.`);
        } catch (e) { aviso('No se pudo consultar el catálogo: ' + e.message); }
    }
    $('alsaTroBuscarBtn').addEventListener('click', buscar);
    $('alsaTroBuscar').addEventListener('keydown', e => { if (e.key === 'Enter') buscar(); });
    $('alsaTroCarritoSearch').addEventListener('input', () => { pagina = 1; pintar(); });
    $('alsaTroPageSize').addEventListener('change', () => { pagina = 1; pintar(); });
    $('alsaTroProveedor').addEventListener('change', async () => {
        try { opciones($('alsaTroListaMaestra'), lista(await C.getJson(cfg.verListasMaestra, { proveedor: $('alsaTroProveedor').value })), '-- Lista maestra --'); }
        catch { opciones($('alsaTroListaMaestra'), [], '-- Lista maestra --'); }
        buscar();
    });
    C.getJson(cfg.tProveedoresUrl)
        .then(d => opciones($('alsaTroProveedor'), lista(d), '-- Proveedor --'))
        .catch(e => aviso('No se pudo cargar la lista de proveedores: ' + e.message));
})();
