/*
 * The data calls PedidosService makes on its open connection, joined to the queries that hold them
 * in PedidosServicioDatos.
 */
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

/// <summary>
/// Extension methods that let PedidosService call these data reads on its SqlConnection. Each one
/// forwards its arguments unchanged to the PedidosServicioDatos query of matching purpose and
/// returns that query's task.
/// </summary>
public static class PedidosServicioConexion
{
    public static Task<IEnumerable<object>> PlantasListarActivasAsync(this SqlConnection db)
        => PedidosServicioDatos.PlantasAsync(db);

    public static Task<IEnumerable<object>> HistorialProductos_ListarAsync(this SqlConnection db, int clienteId)
        => PedidosServicioDatos.HistorialProductosAsync(db, clienteId);

    /// <summary>
    /// soloVenta is passed through, so the catalogue filter is decided by
    /// PedidosServicioDatos.CatalogoAsync.
    /// </summary>
    public static Task<IEnumerable<object>> Productos_ListarCatalogoAsync(this SqlConnection db, bool soloVenta)
        => PedidosServicioDatos.CatalogoAsync(db, soloVenta);

    public static Task<IEnumerable<object>> Diccionario_ListarParaClienteAsync(this SqlConnection db, int clienteId)
        => PedidosServicioDatos.DiccionarioAsync(db, clienteId);

    /// <summary>
    /// Returns the int that AprenderProductoAsync produces for the learned dictionary entry.
    /// </summary>
    public static Task<int> Diccionario_UpsertAsync(this SqlConnection db, DiccionarioAprendizaje data)
        => PedidosServicioDatos.AprenderProductoAsync(db, data);

    /// <summary>
    /// Returns a pair: the customer's specific price, which may be null, and that price's history
    /// rows.
    /// </summary>
    public static Task<(dynamic? Precio, List<dynamic> Hist)> PrecioCliente_ObtenerAsync(this SqlConnection db, int productId, int clienteId)
        => PedidosServicioDatos.PrecioEspecificoAsync(db, productId, clienteId);

    public static Task<IEnumerable<object>> Pedidos_ListarPreciosFrecuentesAsync(this SqlConnection db, int clienteId)
        => PedidosServicioDatos.ListaPreciosFrecuentesAsync(db, clienteId);
}
