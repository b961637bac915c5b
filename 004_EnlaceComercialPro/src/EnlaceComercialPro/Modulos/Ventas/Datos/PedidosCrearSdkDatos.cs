/*
 * Supports creating the unconfirmed order in Lorlerel. It provides a lock taken and released by the
 * same res string, the order header, the stored attempt state (attempt, document, success flag),
 * product-based candidate rows, and the writes that adopt an existing document, mark an attempt or
 * link a newly created one. None of these methods takes a transaction, so each statement stands on
 * its own and the caller has to order the calls. LigarDocumentoAsync adds the attempt-closing
 * fragment between its opening and closing fragments only when limpiarIntento is true.
 */
using System.Data;
using System.Dynamic;
using Dapper;
using EnlaceComercialPro.Servicios;
using EnlaceComercialPro.Utilidades;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

/// <summary>
/// Lo que necesita la creacion del pedido no confirmado en Lorlerel: el candado de la
/// sesion del portal, la lectura y la marca del intento de esa creacion y la
/// vinculacion del documento generado.
/// </summary>
public static class PedidosCrearSdkDatos
{
    /// <summary>
    /// Runs the same lock query as PedidosEntregaDatos.CandadoEntregaAsync, so the two paths
    /// contend when they pass the same res. No transaction is attached, so the lock is released
    /// only by an explicit LiberarCandadoSesionAsync call with the same res.
    /// </summary>
    public static Task<int> CandadoSesionAsync(IDbConnection db, string res)
        => db.ExecuteScalarAsync<int>(Sql.LlavePedidoEnviar, new { res });

    /// <summary>
    /// Must get the exact res string used when the lock was taken. The result is the affected count
    /// from ExecuteAsync.
    /// </summary>
    public static Task<int> LiberarCandadoSesionAsync(IDbConnection db, string res)
        => db.ExecuteAsync(Sql.LlavePedidoLiberar, new { res });

    /// <summary>Encabezado portal del pedido.</summary>
    public static Task<dynamic?> PedidoAsync(IDbConnection db, int idPedido)
        => db.QueryFirstOrDefaultAsync(Sql.PedidoLeer, new { id = idPedido });

    /// <summary>Rellena el documento del encabezado solo si todavia no tiene uno (idempotente).</summary>
    public static Task<int> RellenarDocPedidoAsync(IDbConnection db, int idPedido, long doc)
        => db.ExecuteAsync(Sql.PedidoSetDocFill, new { id = idPedido, doc });

    /// <summary>Documento ya vinculado al pedido (0/null = todavia no hay uno).</summary>
    public static Task<long?> DocPedidoAsync(IDbConnection db, int idPedido)
        => db.ExecuteScalarAsync<long?>(Sql.PedidoGetDoc, new { id = idPedido });

    /// <summary>
    /// Candidatos de renglon por producto: el documento y el id_portal, que viaja como texto.
    /// </summary>
    public static Task<IEnumerable<(long DocumentId, string IdPortal)>> CandidatosProductoAsync(
        IDbConnection db, string codigo, long idNum)
        => db.QueryAsync<(long DocumentId, string IdPortal)>(Sql.CandidatosPorProducto,
            new { codigo, idNum });

    /// <summary>
    /// Estado persistido de la creacion: intento, documento y marca de exito.
    /// </summary>
    public static Task<(string? Intento, long? Doc, int? Exito)> IntentoAsync(
        IDbConnection db, int idPedido)
        => db.QueryFirstOrDefaultAsync<(string? Intento, long? Doc, int? Exito)>(
            Sql.PedidoCrearIntentoLeer, new { id = idPedido });

    /// <summary>
    /// Adopta un documento existente de Lorlerel y lo liga al pedido como una creacion exitosa.
    /// </summary>
    public static Task<int> AdoptarDocumentoAsync(IDbConnection db, int idPedido, long doc)
        => db.ExecuteAsync(Sql.PedidoCrearGuardarAdopcion, new { id = idPedido, doc });

    /// <summary>Registra la marca del intento de creacion sobre Lorlerel.</summary>
    public static Task<int> MarcarIntentoAsync(IDbConnection db, int idPedido, int m)
        => db.ExecuteAsync(Sql.PedidoSetCrearIntento, new { id = idPedido, m });

    /// <summary>
    /// Liga a un pedido existente el documento que Lorlerel acaba de generar, y opcionalmente
    /// cierra el intento de creacion.
    /// </summary>
    public static Task<int> LigarDocumentoAsync(IDbConnection db, int idPedido, long doc,
        bool limpiarIntento)
        => db.ExecuteAsync(
            Sql.PedidoLigarDocumento
            + (limpiarIntento ? Sql.PedidoLigarDocumentoConCierreIntento : "")
            + Sql.PedidoLigarDocumentoCierre,
            new { id = idPedido, doc });

    /// <summary>
    /// oc is bound as given. A 0 result means no row matched idPedido.
    /// </summary>
    public static Task<int> GuardarOrdenCompraAsync(IDbConnection db, int idPedido, string oc)
        => db.ExecuteAsync(Sql.PedidoGuardarOrdenCompra, new { id = idPedido, oc });

    /// <summary>
    /// Null when the query returns no row or a null value.
    /// </summary>
    public static Task<int?> ModuloTipoPedidoAsync(IDbConnection db)
        => db.ExecuteScalarAsync<int?>(Sql.PedidoModuloTipo);

    /// <summary>
    /// Returns the stored text unparsed, or null when there is no row. Callers have to read the
    /// format themselves.
    /// </summary>
    public static Task<string?> ModulosSdkPermitidosAsync(IDbConnection db)
        => db.ExecuteScalarAsync<string?>(Sql.SdkModulosPermitidos);

    /// <summary>
    /// ExecuteScalarAsync&lt;int&gt; turns a missing row or a null into 0, so 0 covers both "none"
    /// and "not found".
    /// </summary>
    public static Task<int> TiposPedidoDelModuloAsync(IDbConnection db, int moduleId)
        => db.ExecuteScalarAsync<int>(Sql.SdkTiposPedidoDelModulo, new { moduleId });
}
