/*
 * Queries shared by the inbox actions and the detail actions: document data read from Lorlerel, a
 * count of other orders already holding the same document (used to keep one document per order),
 * and the recalculation of an order's amount, which can join a transaction the caller already has
 * open.
 */
using System.Data;
using System.Dynamic;
using Dapper;
using EnlaceComercialPro.Servicios;
using EnlaceComercialPro.Utilidades;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

/// <summary>
/// Lo que comparten las acciones de la bandeja y las del detalle: los datos del documento
/// de Lorlerel, la revision de documentos ligados a otro pedido y el recalculo del importe.
/// </summary>
public static class PedidosDatos
{
    /// <summary>
    /// Returns null when the document id matches no row, so callers must check before using the
    /// result.
    /// </summary>
    public static Task<Modelos.PedidoDocBriteVexnfo?> DocLorlerelAsync(IDbConnection db, long documentId)
        => db.QueryFirstOrDefaultAsync<Modelos.PedidoDocBriteVexnfo>(Sql.PedidosDocLorlerel, new { documentId });

    /// <summary>
    /// El mismo documento de Lorlerel debe quedar ligado a un solo pedido. Si es el
    /// mismo pedido, no es otro.
    /// </summary>
    public static Task<int> OtrosPedidosConDocumentoAsync(IDbConnection db, int idPedido, long doc)
        => db.ExecuteScalarAsync<int>(Sql.OtroPedidoConDocumento, new { idPedido, doc });

    /// <summary>
    /// Pass tx whenever the connection has an open transaction. SqlClient rejects a command on such
    /// a connection unless the command is given that transaction.
    /// </summary>
    public static Task<int> RecalcularImporteAsync(IDbConnection db, int id, IDbTransaction? tx = null)
        => db.ExecuteAsync(Sql.PedidoRecalcularImporte, new { id }, tx);
}
