/*
 * Data calls for deliveries and for the detail the customer can edit. They cover the order's
 * customer and owner, a lock around saving the detail, the current detail state, the document
 * linked to the order and whether another order holds it, and marking a delivery with its
 * document, status and completeness. They also check which customer owns a Lorlerel document and
 * unlink documents that now belong to someone else. Every method is a single statement without a
 * transaction, so the caller decides how locks, checks and writes are ordered.
 */
using System.Data;
using System.Dynamic;
using Dapper;
using EnlaceComercialPro.Servicios;
using EnlaceComercialPro.Utilidades;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

/// <summary>
/// Lo de las entregas y el detalle editable que usa el cliente: el encabezado con su dueno,
/// el candado del guardado del detalle, el documento ligado al pedido y la actualizacion de
/// estatus y documento del pedido.
/// </summary>
public static class PedidosEntregaDatos
{
    /// <summary>
    /// The parameter is named IdPedido here, while other methods in this class bind it as id. The
    /// name must match the one used in the SQL.
    /// </summary>
    public static Task<dynamic?> ClienteDelPedidoAsync(IDbConnection db, int idPedido)
        => db.QueryFirstOrDefaultAsync(Sql.PedidosEntregaClienteDelPedido, new { IdPedido = idPedido });

    /// <summary>
    /// The scalar the detail lock query returns. It is separate from the delivery lock, which uses
    /// a different Sql key.
    /// </summary>
    public static Task<int> CandadoDetalleAsync(IDbConnection db, string res)
        => db.ExecuteScalarAsync<int>(Sql.LlavePedidoDetalle, new { res });

    /// <summary>
    /// Returns a dynamic row, or null when the order does not exist. Fields are read by name at
    /// runtime.
    /// </summary>
    public static Task<dynamic?> EstadoParaDetalleAsync(IDbConnection db, int idPedido)
        => db.QueryFirstOrDefaultAsync(Sql.PedidosEntregaDetalleEstado, new { IdPedido = idPedido });

    /// <summary>
    /// detalleJson is stored as given, with no parsing here. The result is the affected row count.
    /// </summary>
    public static Task<int> GuardarDetalleAsync(IDbConnection db, int idPedido, string detalleJson)
        => db.ExecuteAsync(Sql.PedidosEntregaDetalleGuardar, new { IdPedido = idPedido, DetalleJSON = detalleJson });

    /// <summary>
    /// Null when no row matches idPedido.
    /// </summary>
    public static Task<long?> DuenoAsync(IDbConnection db, int idPedido)
        => db.ExecuteScalarAsync<long?>(Sql.PedidosEntregaDuenoDelPedido, new { id = idPedido });

    /// <summary>Documento ya vinculado al pedido (null/0 = todavia no hay uno).</summary>
    public static Task<long?> DocPedidoAsync(IDbConnection db, int idPedido)
        => db.ExecuteScalarAsync<long?>(Sql.PedidosEntregaDocPedido, new { id = idPedido });

    /// <summary>Cuantos otros pedidos tienen ya ligado el mismo documento.</summary>
    public static Task<int> LigadoAOtroAsync(IDbConnection db, int idPedido, long doc)
        => db.ExecuteScalarAsync<int>(Sql.PedidosEntregaLigadoAOtro, new { id = idPedido, doc });

    /// <summary>
    /// Writes the document for the order as given and returns how many rows changed. It does not
    /// check LigadoAOtroAsync, so that check is the caller's job.
    /// </summary>
    public static Task<int> GuardarDocPedidoAsync(IDbConnection db, int idPedido, long doc)
        => db.ExecuteAsync(Sql.PedidosGuardarDocPedido, new { id = idPedido, doc });

    /// <summary>
    /// Uses the same Sql.LlavePedidoEnviar as PedidosCrearSdkDatos.CandadoSesionAsync, so delivery
    /// and SDK creation block each other for the same res.
    /// </summary>
    public static Task<int> CandadoEntregaAsync(IDbConnection db, string res)
        => db.ExecuteScalarAsync<int>(Sql.LlavePedidoEnviar, new { res });

    /// <summary>
    /// Null covers both "no row" and "null status", and callers cannot tell the two apart.
    /// </summary>
    public static Task<string?> EstatusAsync(IDbConnection db, int idPedido)
        => db.ExecuteScalarAsync<string?>(Sql.PedidosEntregaEstatus, new { id = idPedido });

    /// <summary>
    /// estatus and completo are sent unchanged. The meaning of completo's values lives in the SQL.
    /// </summary>
    public static Task<int> MarcarEntregaAsync(IDbConnection db, int idPedido, long doc,
        string estatus, int completo)
        => db.ExecuteAsync(Sql.PedidosMarcarEntrega,
            new { id = idPedido, doc, estatus, completo });

    /// <summary>Documento y cliente actuales del pedido.</summary>
    public static Task<dynamic?> DocYClienteAsync(IDbConnection db, int idPedido)
        => db.QueryFirstOrDefaultAsync(Sql.PedidosEntregaDocYCliente, new { id = idPedido });

    /// <summary>El cliente (BusinessEntityID) dueno de un documento en Lorlerel.</summary>
    public static Task<long?> DuenoDocumentoAsync(IDbConnection db, long docId)
        => db.QueryFirstOrDefaultAsync<long?>(Sql.PedidosDuenoDeDocumento, new { docId });

    /// <summary>
    /// Desliga del pedido los documentos que en Lorlerel ya pertenecen a otro cliente.
    /// </summary>
    public static Task<int> DesligarDocsReasignadosAsync(IDbConnection db, int idPedido, long cli)
        => db.ExecuteAsync(Sql.PedidosEntregaDesligarReasignados, new { idPedido, cli });
}
