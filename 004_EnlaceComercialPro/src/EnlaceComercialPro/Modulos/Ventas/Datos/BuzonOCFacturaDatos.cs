/*
 * Supports invoicing an inbox entry, with each method running one SqlEBOFactura command through
 * Dapper. It reads the entry's state, lines, products and agreed prices, records a pending
 * invoicing attempt, and writes per-line invoiced quantities and the entry's final state. The
 * attempt reads and writes run directly on the connection. Line inserts, state marking, product
 * assignment and the lock accept the caller's transaction so they can commit together.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Modelos;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

public static class BuzonOCFacturaDatos
{
    /// <summary>
    /// Columns map to the tuple by position; with no row the default tuple comes back, leaving
    /// Estado and every other field null.
    /// </summary>
    public static Task<(string Estado, int? BeId, string? RfcEmisor, string? RfcCliente,
        decimal? SubtotalOC, decimal? Total, long? DocumentId)> EntradaAsync(IDbConnection c, int idEntrante) =>
        c.QueryFirstOrDefaultAsync<(string, int?, string?, string?, decimal?, decimal?, long?)>(SqlEBOFactura.Entrada,
            new { id = idEntrante });

    public static Task<string?> EstadoAsync(IDbConnection c, int idEntrante) =>
        c.ExecuteScalarAsync<string?>(SqlEBOFactura.Estado, new { id = idEntrante });

    public static Task<(long? Id, decimal? Subtotal)> IntentoAsync(IDbConnection c, int idEntrante) =>
        c.QueryFirstOrDefaultAsync<(long?, decimal?)>(SqlEBOFactura.Intento, new { id = idEntrante });

    public static Task<int> LimpiarIntentoAsync(IDbConnection c, int idEntrante) =>
        c.ExecuteAsync(SqlEBOFactura.LimpiarIntento, new { id = idEntrante });

    /// <summary>
    /// The six selected columns must come in this order, because Dapper fills value tuples
    /// positionally.
    /// </summary>
    public static Task<IEnumerable<(int Linea, string Concepto, decimal Cant,
        decimal Valor, decimal Importe, string Desc)>> RenglonesAsync(IDbConnection c, int idEntrante) =>
        c.QueryAsync<(int, string, decimal, decimal, decimal, string)>(SqlEBOFactura.Renglones,
            new { id = idEntrante });

    /// <summary>
    /// Dapper expands the ids array into a list with one parameter per element for the SQL text to
    /// use.
    /// </summary>
    public static Task<IEnumerable<BuzonProducto>> ProductosAsync(IDbConnection c, int[] ids) =>
        c.QueryAsync<BuzonProducto>(SqlEBOFactura.Productos, new { ids });

    public static Task<IEnumerable<(long ProductId, decimal Pactado)>> PactadosAsync(IDbConnection c,
        int? beid, int[] ids) =>
        c.QueryAsync<(long, decimal)>(SqlEBOFactura.Pactados, new { beid, ids });

    /// <summary>
    /// With no matching invoice the default tuple comes back, so DocumentId is 0 and DocumentNo is
    /// null; that is how a caller can tell there is none.
    /// </summary>
    public static Task<(long DocumentId, string DocumentNo)> FacturaMismaOcAsync(IDbConnection c,
        int? beid, int mod, string oc, int idEntrante) =>
        c.QueryFirstOrDefaultAsync<(long, string)>(SqlEBOFactura.FacturaMismaOc,
            new { beid, mod, oc, idE = idEntrante });

    public static Task<int> AnotarIntentoAsync(IDbConnection c, int idEntrante, decimal subtotal) =>
        c.ExecuteAsync(SqlEBOFactura.AnotarIntento, new { id = idEntrante, sub = subtotal });

    public static Task<int> InsertarFacturaRenglonAsync(IDbConnection c, IDbTransaction? tx,
        int idEntrante, long documentId, int linea, decimal cantidad, decimal importe, string usuario) =>
        c.ExecuteAsync(SqlEBOFactura.InsertarFacturaRenglon,
            new { id = idEntrante, doc = documentId, lin = linea, q = cantidad, imp = importe, u = usuario }, tx);

    /// <summary>
    /// extras selects which variant of the update text is built; both variants receive the same
    /// parameters.
    /// </summary>
    public static Task<int> MarcarFacturadaAsync(IDbConnection c, IDbTransaction? tx,
        bool extras, string nuevo, long documentId, string usuario, int idEntrante) =>
        c.ExecuteAsync(SqlEBOFactura.MarcarFacturada(extras),
            new { nuevo, doc = documentId, u = usuario, id = idEntrante }, tx);

    public static Task<int> CandadoSkuAsync(IDbConnection c, IDbTransaction? tx, string recurso) =>
        c.ExecuteScalarAsync<int>(SqlEBOFactura.CandadoSku, new { r = recurso }, tx);

    public static Task<int> AsignarProductoAsync(IDbConnection c, IDbTransaction? tx,
        int productId, int idEntrante, int linea) =>
        c.ExecuteAsync(SqlEBOFactura.AsignarProducto, new { pid = productId, id = idEntrante, lin = linea }, tx);

    public static Task<decimal?> TotalConRetencionAsync(IDbConnection c, long documentId) =>
        c.ExecuteScalarAsync<decimal?>(SqlEBOFactura.TotalConRetencion, new { doc = documentId });
}
