/*
 * The order queries PedidosController calls on its connection, joined to the data classes that
 * hold them.
 */
using EnlaceComercialPro.Modulos.Ventas.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas;

public static class PedidosConexion
{
    public static Task<int> ContarOtrosPedidosConDocumentoAsync(this SqlConnection db, int idPedido, long documentId)
        => PedidosDatos.OtrosPedidosConDocumentoAsync(db, idPedido, documentId);

    // The order row the detail shows (null when it does not exist); its IdCliente decides access.
    // The detail level the caller names does not change the row.
    public static Task<dynamic?> PuedeVerPedidoAsync(this SqlConnection db, int idPedido, int nivel)
        => PedidosEstatusDatos.TimelinePedidoAsync(db, idPedido);

    // The order's history; staff also see who made each change.
    public static Task<IEnumerable<dynamic>> GetDetallePedidoAsync(this SqlConnection db, int idPedido, bool interno)
        => PedidosEstatusDatos.TimelineHistorialAsync(db, idPedido, interno);

    public static Task<IEnumerable<dynamic>> GetConsultaPedidos(this SqlConnection db, long? idCliente,
        int limit, DateTime? fechaDesde, bool busquedaOn, string busqueda, long numeroPedido)
        => PedidosBandejaDatos.BandejaAsync(db, idCliente, limit, fechaDesde, busquedaOn ? 1 : 0, busqueda, numeroPedido);

    public static Task<int> GetConteoConsultaPedidos(this SqlConnection db, long? idCliente, DateTime? fechaDesde)
        => PedidosBandejaDatos.AbiertosAntesDeAsync(db, idCliente, fechaDesde);
}
