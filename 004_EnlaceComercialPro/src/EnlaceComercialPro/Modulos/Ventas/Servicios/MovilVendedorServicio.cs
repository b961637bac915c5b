/*
 * Serves the sales-rep mobile API from two databases. The IBC connection holds customers,
 * catalogue, orders and notices. The central connection maps a user to a seller, keeps the
 * per-device order keys and stores push tokens. Read methods resolve the seller id from the
 * central database, then check on the IBC database that the customer is in that seller's portfolio
 * before returning anything. Order creation reserves a (device, key) row centrally, saves the
 * order on IBC, then confirms the row with the new id. It releases the row on any rejection or
 * failure that happens before the order exists.
 */
using System.Text.Json.Nodes;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;
using SynoBex.Modulos.Inventarios.Servicios;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

/// <summary>
/// Lógica de la API móvil para vendedor: cartera, ficha de cliente, catálogo, pedidos con idempotencia,
/// mis pedidos, avisos y token push.
/// </summary>
public sealed class MovilVendedorServicio(IConnectionStringAccessor cs, Microsoft.Extensions.Configuration.IConfiguration cfg, IPedidosService pedidos, IInventoryService inventario)
{
    /// <summary>
    /// Both factories return a new, unopened connection, and every caller disposes it through
    /// using.
    /// </summary>
    private SqlConnection AbrirIbc() => new(cs.GetConexionIBC());
    private SqlConnection AbrirCentral() => new(ConexionAdminHelper.GetCentralConnectionString(cfg));

    /// <summary>IdVendedor del usuario. null si no es vendedor o no hay empresa.</summary>
    private async Task<long?> ObtenerIdVendedorAsync(ContextoMovil ctx)
    {
        // Returns null without touching the database when the company is blank or the user id is
        // zero or negative.
        if (string.IsNullOrWhiteSpace(ctx.Empresa) || ctx.IdUsuario <= 0) return null;
        using var c = AbrirCentral();
        return await VendedorWebSqlHelper.ObtenerIdVendedorPorUsuarioClaveAsync(c, ctx.IdUsuario, ctx.Empresa);
    }

    /// <summary>
    /// Cartera de clientes asignados al vendedor. q libre + soloVencidos.
    /// </summary>
    public async Task<CarteraMovil> ClientesAsync(ContextoMovil ctx, string? q, bool soloVencidos, int pagina)
    {
        var idVendedor = await ObtenerIdVendedorAsync(ctx);
        using var bd = AbrirIbc();
        var lista = (await bd.ObtenerClientesDelVendedorAsync(idVendedor, q, VendedorWebSqlHelper.EsBusquedaNumericaPura(q), soloVencidos, pagina)).ToList();
        // Each row carries the overall TotalRegistros and TotalVencidas counts, so they are read
        // from the first row of the page. An empty page yields 0 for both.
        var primero = lista.FirstOrDefault() as IDictionary<string, object?>;
        return new CarteraMovil(lista, idVendedor.HasValue, primero is null ? 0 : Conv.Int(primero["TotalRegistros"]), primero is null ? 0 : Conv.Int(primero["TotalVencidas"]));
    }

    /// <summary>Ficha completa de un cliente de la cartera del vendedor. null si no es de su cartera.</summary>
    public async Task<FichaClienteMovil?> ClienteAsync(ContextoMovil ctx, int id)
    {
        var idVendedor = await ObtenerIdVendedorAsync(ctx);
        using var bd = AbrirIbc();
        await bd.OpenAsync();
        // The portfolio check runs before any customer data is read, so a customer outside the
        // portfolio gets null and nothing else.
        if (!await bd.EsClienteDelVendedorAsync(id, idVendedor)) return null;
        var c = await bd.ObtenerFichaRapidaClienteAsync(id);
        // When the file row or its ClaveClie value is missing, 30 is used. That value then drives
        // both the sales history and the totals.
        var valorClave = c is not null && c.TryGetValue("ClaveClie", out var v) ? v : null;
        var clave = valorClave is null ? 30 : Conv.Int(valorClave);
        var historial = (await bd.ListarVentasClienteAsync(id, clave)).ToList();
        var (totalVtas, saldo) = await bd.ObtenerTotalesClienteAsync(id, clave);
        // With no file row, available credit is 0 instead of failing on the indexer.
        var disponible = c is null ? 0 : Conv.Dec(c["CreditoDisponible"]);
        var plantas = await bd.ListarPlantasClienteAsync(id);
        return new FichaClienteMovil(c, disponible, totalVtas, saldo, clave, historial, plantas);
    }

    /// <summary>Catálogo de productos para el pedido de un cliente de la cartera. null si el cliente no es suyo.</summary>
    public async Task<IEnumerable<object>?> ProductosAsync(ContextoMovil ctx, int clienteId, string? q, int pagina, bool conExistencia)
    {
        var idVendedor = await ObtenerIdVendedorAsync(ctx);
        using var bd = AbrirIbc();
        await bd.OpenAsync();
        // The same portfolio check as the customer file; the catalogue is never read for a
        // customer that is not the seller's.
        if (!await bd.EsClienteDelVendedorAsync(clienteId, idVendedor)) return null;
        return (await bd.ObtenerCatalogoMovilAsync(clienteId, q, VendedorWebSqlHelper.EsBusquedaNumericaPura(q), pagina, conExistencia)).ToList();
    }

    /// <summary>Crea el pedido del vendedor con idempotencia por (dispositivo, clave del pedido): un reintento
    /// con la misma clave devuelve el pedido ya creado.</summary>
    public async Task<ResultadoPedidoMovil> CrearPedidoAsync(ContextoMovil ctx, MovilPedidoReq req)
    {
        // The key is validated first because the idempotency lookup and reservation below depend
        // on it.
        var error = ReglasMovilVendedor.ValidarPartidasYClave(req, out var clave);
        if (error is not null) return PedidoMovilMensajes.Error(error);
        if (ctx.DispositivoId <= 0 || string.IsNullOrWhiteSpace(ctx.Empresa)) return PedidoMovilMensajes.Error("No se identificó el dispositivo o la empresa.");
        error = ReglasMovilVendedor.ValidarTextos(req, out var comentario, out var vencimiento);
        if (error is not null) return PedidoMovilMensajes.Error(error);

        using var central = AbrirCentral();
        await central.OpenAsync();
        // A positive stored id means the order already exists, so a retry returns it with the
        // repeat flag: a confirmed id of 1234 gives Creado(1234, true). Zero or less means the key
        // is reserved but not yet confirmed, so the answer is "in process".
        var previo = await central.BuscarPedidoMovilAsync(ctx.DispositivoId, clave);
        if (previo.HasValue) return previo.Value > 0 ? PedidoMovilMensajes.Creado(previo.Value, true) : PedidoMovilMensajes.EnProceso();
        try
        {
            // Two requests can both pass the lookup. SQL Server errors 2627 and 2601 are
            // unique-key violations, meaning the other request reserved the same key first, so
            // this one answers "in process".
            await central.ReservarPedidoMovilAsync(ctx.DispositivoId, clave, ctx.Empresa);
        }
        catch (SqlException ex) when (ex.Number == 2627 || ex.Number == 2601) { return PedidoMovilMensajes.EnProceso(); }

        // Libera la reserva de la clave antes de rechazar para que el móvil pueda reintentar.
        async Task<ResultadoPedidoMovil> Rechazar(string mensaje)
        {
            await central.LiberarPedidoMovilAsync(ctx.DispositivoId, clave);
            return PedidoMovilMensajes.Error(mensaje);
        }

        // Stays 0 until the order is saved. The catch uses it to decide whether the reservation
        // may still be released.
        var idPedido = 0;
        try
        {
            var idVendedor = await ObtenerIdVendedorAsync(ctx);
            using var ibc = AbrirIbc();
            await ibc.OpenAsync();
            if (!await ibc.EsClienteDelVendedorAsync(req.ClienteId, idVendedor)) return await Rechazar("El cliente no pertenece a la cartera del vendedor.");
            if (await inventario.IsAlmacenCongeladoAsync(ctx.SucursalId)) return await Rechazar(PedidoMovilMensajes.CongeladaNoDisponible);
            // A null or blank plant means none. Only a non-empty plant is checked against the
            // customer, and none is stored as null.
            var plantaVenta = (req.Planta ?? "").Trim();
            if (plantaVenta.Length > 0 && !await ibc.ExisteClienteCentralAsync(req.ClienteId, plantaVenta)) return await Rechazar("La planta de venta no es válida para el cliente.");

            var partidasJson = new JsonArray();
            // Lines are grouped before checking. The first invalid quantity, unknown product or
            // missing price rejects the whole order before anything is written.
            foreach (var p in ReglasMovilVendedor.AgruparPartidas(req.Partidas))
            {
                if (!p.Valida) return await Rechazar(PedidoMovilMensajes.Cantidad);
                var datos = await ibc.ObtenerDatosProductoAsync(p.ProductoId);
                if (datos is null) return await Rechazar(PedidoMovilMensajes.Producto);
                var precios = await pedidos.GetPrecioEspecificoAsync(p.ProductoId, req.ClienteId) as IDictionary<string, object?>;
                // A missing price row or a null Precio becomes 0, which the next check rejects.
                var precio = precios is null ? 0m : Conv.Dec(precios["Precio"] ?? 0m);
                if (precio <= 0) return await Rechazar("El producto " + datos.Value.ClaveProd + " no tiene precio para este cliente.");
                // Minimo is optional and defaults to 0 when absent or null.
                var minimo = precios != null && precios.TryGetValue("Minimo", out var m) && m != null ? Conv.Dec(m) : 0m;
                partidasJson.Add(ReglasMovilVendedor.PartidaJson(datos.Value.ClaveProd, datos.Value.Unidad, p.Cantidad, precio, p.Comentario, minimo));
            }

            // Only the order insert runs in the transaction. It commits before the central
            // confirmation.
            using (var tx = ibc.BeginTransaction())
            {
                idPedido = await ibc.GuardarPedidoWebAsync(tx, req.ClienteId, plantaVenta.Length > 0 ? plantaVenta : null, comentario.Trim(), ReglasMovilVendedor.ArmarDetalle(partidasJson, vencimiento), ctx.Usuario);
                tx.Commit();
            }
            // If this confirmation throws, idPedido is already set, so the reservation is kept. A
            // retry then gets "in process" instead of creating a second order.
            await central.ConfirmarPedidoMovilAsync(ctx.DispositivoId, clave, idPedido);
            try
            {
                // Logging failures are swallowed so a saved order is still reported as created.
                await ibc.RegistrarBitacoraAsync(ctx.Usuario, $"Pedido móvil {idPedido} creado: cliente {req.ClienteId}, {partidasJson.Count} partidas, dispositivo {ctx.DispositivoId}.", ctx.Ip);
            }
            catch { }
            return PedidoMovilMensajes.Creado(idPedido, false);
        }
        catch (Exception ex)
        {
            // The key is released only when no order was saved; a failing release is ignored so
            // the original error is the one wrapped.
            if (idPedido == 0)
            {
                try { await central.LiberarPedidoMovilAsync(ctx.DispositivoId, clave); } catch { }
            }
            // Every failure leaves as PedidoMovilException, whether or not the reservation was
            // released.
            throw new PedidoMovilException(ex);
        }
    }

    /// <summary>Pedidos del usuario, paginados.</summary>
    public async Task<List<PedidoMovilFila>> MisPedidosAsync(ContextoMovil ctx, int pagina)
    {
        using var bd = AbrirIbc();
        // Filters by user name only, with no seller or portfolio check.
        return (await bd.ListarPedidosMovilAsync(ctx.Usuario, pagina)).ToList();
    }

    /// <summary>Detalle de un pedido mío con partidas. null si no es mío.</summary>
    public async Task<DetallePedidoMovil?> PedidoAsync(ContextoMovil ctx, int id)
    {
        using var bd = AbrirIbc();
        var p = await bd.ObtenerPedidoMovilAsync(id);
        // A missing order and another user's order both give null; the admin flag is passed to the
        // ownership rule.
        if (p is null || !ReglasMovilVendedor.PedidoPropio(p.Usuario, ctx.Usuario, ctx.EsAdmin)) return null;
        // Parse errors in DetalleJSON come back through errorPartidas instead of an exception. The
        // total is computed from the same JSON.
        var partidas = ReglasMovilVendedor.Partidas(p.DetalleJSON, out var errorPartidas);
        var descuentos = (await bd.ListarCategoriasDescuentoPedidoAsync(id)).ToList();
        return new DetallePedidoMovil(p, errorPartidas, ReglasMovilVendedor.TotalPedido(p.DetalleJSON), partidas, descuentos);
    }

    /// <summary>Avisos del móvil desde una fecha. Si la fecha no es válida devuelve la fecha más reciente
    /// y una lista vacía.</summary>
    public async Task<(DateTime MasReciente, List<AvisoMovilFila> Lista)> AvisosAsync(ContextoMovil ctx, string? desde)
    {
        using var bd = AbrirIbc();
        // The current latest change date is read first so it can be returned even when desde is
        // rejected.
        var masReciente = await bd.ObtenerFechaCambioAvisosActual();
        if (!ReglasMovilVendedor.DesdeValido(desde, masReciente, out var dt))
            return (masReciente, []);
        var lista = (await bd.ListarAvisosMovilAsync(ctx.Usuario, dt)).ToList();
        // The returned date is worked out from the rows' FechaCambio values together with the
        // stored latest date.
        return (ReglasMovilVendedor.MasReciente(lista.Select(f => f.FechaCambio).ToList(), masReciente), lista);
    }

    /// <summary>Guarda el token push del dispositivo (un token vacío se guarda como null).</summary>
    public async Task PushTokenAsync(ContextoMovil ctx, string token)
    {
        using var c = AbrirCentral();
        // The token is saved against both the device id and the user id.
        await c.GuardarPushTokenAsync(ctx.DispositivoId, ctx.IdUsuario, token.Length > 0 ? token : null);
    }
}
