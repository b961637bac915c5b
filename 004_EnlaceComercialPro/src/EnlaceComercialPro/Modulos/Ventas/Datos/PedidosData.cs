/*
 * The delivery steps PedidosController.GenerarEntrega calls, joined to PedidosEntregaDatos, which
 * holds their statements.
 */
using System.Data;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

public static class PedidosData
{
    // The ERP module id of order documents is not in the source (compile-only): no document passes
    // as an order document here, so a document override is refused.
    public const int ModuleIdPedido = 0;

    public static Task<long?> LeerClientePedidoAsync(IDbConnection db, int idPedido)
        => PedidosEntregaDatos.DuenoAsync(db, idPedido);

    public static Task<long?> ObtenerDocumentIdPedidoEntregaAsync(IDbConnection db, int idPedido)
        => PedidosEntregaDatos.DocPedidoAsync(db, idPedido);

    public static Task<int> DocumentoPerteneceAOtroPedidoAsync(IDbConnection db, int idPedido, long documentId)
        => PedidosEntregaDatos.LigadoAOtroAsync(db, idPedido, documentId);

    public static Task<int> AnotarDocumentoAsync(IDbConnection db, int idPedido, long documentId)
        => PedidosEntregaDatos.GuardarDocPedidoAsync(db, idPedido, documentId);

    public static async Task<string> LeerEstatusPedidoCortoAsync(IDbConnection db, int idPedido)
        => await PedidosEntregaDatos.EstatusAsync(db, idPedido) ?? "";

    public static Task<int> RegistrarEntregaAsync(IDbConnection db, int idPedido, long documentId, string estatus, bool completo)
        => PedidosEntregaDatos.MarcarEntregaAsync(db, idPedido, documentId, estatus, completo ? 1 : 0);
}
