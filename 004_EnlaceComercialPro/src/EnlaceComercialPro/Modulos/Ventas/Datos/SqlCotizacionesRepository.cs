/*
 * Reads of the quotation console (module CotizacionesSDKController), written from its calls over
 * the view and tables the older Controllers/CotizacionesSDKController reads: vwLBSDocCustomerQuoteList
 * and docDocumentItem. Column aliases are the names the caller reads. The view holds no balance,
 * so Pendiente is 0; Estatus follows the Cancelled flag.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Ventas;

/// <summary>
/// Holds no state. Each method runs on the connection its caller passes. The list and single-header
/// reads share Encabezado, so both return the same aliased columns.
/// </summary>
public static class SqlCotizacionesRepository
{
    /// <summary>
    /// v.* comes first, so the aliases are extra columns beside the view's own, not replacements: a
    /// row carries both DocFolio and FolioCompleto. Pendiente is cast to decimal(18,2), so it reads
    /// as a decimal zero.
    /// </summary>
    private const string Encabezado = @"v.*, v.DocFolio AS FolioCompleto, v.DateDocument AS Fecha,
        v.BusinessEntityName AS ClienteNombre, v.SalesRep AS Agente, v.IntlSymbol AS Moneda,
        v.SubTotal AS Subtotal, v.TotalDiscount AS Descuento, v.TotalTax AS Impuesto,
        CAST(0 AS decimal(18,2)) AS Pendiente, v.Comments AS Observaciones,
        CASE WHEN v.Cancelled = 1 THEN 'Cancelada' ELSE 'Vigente' END AS Estatus";

    /// <summary>Page of live quotations, newest first; folio and search arrive LIKE-escaped.</summary>
    public static async Task<(List<dynamic> Items, int Total)> ListarAsync(IDbConnection db, int offset, int limit,
        DateTime? desde, DateTime? hasta, long? clienteId, string folio, string search)
    {
        // Both statements reuse this text, so Total counts exactly the rows the page is cut from.
        // A @cli of 0, or an empty folio or search, switches its test off. A null folio or search
        // makes its line true for no row.
        const string filtro = @"WHERE v.Cancelled = 0 AND v.Deleted = 0
  AND (@desde IS NULL OR v.DateDocument >= @desde)
  AND (@hasta IS NULL OR v.DateDocument <= @hasta)
  AND (@cli = 0 OR v.OwnedBusinessEntityID = @cli)
  AND (@folio = '' OR v.DocFolio LIKE '%' + @folio + '%')
  AND (@search = '' OR v.BusinessEntityName LIKE '%' + @search + '%' OR v.DocFolio LIKE '%' + @search + '%'
       OR v.Title LIKE '%' + @search + '%')";
        // One round trip returns two result sets. A clienteId that is null or not above 0 becomes
        // 0, meaning every customer. With offset 40 and limit 20, the page holds rows 41 to 60 by
        // DocumentID descending.
        using var multi = await db.QueryMultipleAsync($@"
SELECT {Encabezado} FROM vwLBSDocCustomerQuoteList v {filtro}
ORDER BY v.DocumentID DESC OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY;
SELECT COUNT(*) FROM vwLBSDocCustomerQuoteList v {filtro};",
            new { offset, limit, desde, hasta, cli = clienteId is > 0 ? clienteId.Value : 0L, folio, search });
        // Result sets are read in the order sent: the page first, then the count, which COUNT(*)
        // always returns as one row.
        var items = (await multi.ReadAsync()).ToList();
        return (items, await multi.ReadSingleAsync<int>());
    }

    /// <summary>
    /// There is no Cancelled or Deleted test here, so a cancelled quotation still comes back with
    /// Estatus 'Cancelada'. The result is null when no row has that id.
    /// </summary>
    public static Task<dynamic?> ObtenerEncabezadoAsync(IDbConnection db, long id) =>
        db.QueryFirstOrDefaultAsync<dynamic?>($"SELECT {Encabezado} FROM vwLBSDocCustomerQuoteList v WHERE v.DocumentID = @id", new { id });

    /// <summary>
    /// A DeletedOn before 1900-01-01 counts as not deleted, the same as null. Factor is the
    /// constant 1 on every line.
    /// </summary>
    public static async Task<List<dynamic>> ObtenerItemsAsync(IDbConnection db, long id) =>
        (await db.QueryAsync(@"
SELECT i.LineNumber, i.ProductKey AS Codigo, i.Description AS Descripcion, i.Quantity AS Cantidad,
       i.ClaveUnidad AS Unidad, i.UnitPrice AS Precio, i.DiscountPerc, i.TaxPerc, i.Total AS Importe, 1 AS Factor
FROM docDocumentItem i WITH(NOLOCK)
WHERE i.DocumentID = @id AND (i.DeletedOn IS NULL OR i.DeletedOn < '1900-01-01')
ORDER BY i.LineNumber", new { id })).ToList();

    /// <summary>
    /// Customers come only from live quotations, so one with none is not found. An empty q lists
    /// the first 50 by name.
    /// </summary>
    public static Task<IEnumerable<dynamic>> BuscarClientesAsync(IDbConnection db, string q) =>
        db.QueryAsync(@"
SELECT DISTINCT TOP 50 v.OwnedBusinessEntityID AS id, v.BusinessEntityName AS nombre
FROM vwLBSDocCustomerQuoteList v
WHERE v.Cancelled = 0 AND v.Deleted = 0 AND (@q = '' OR v.BusinessEntityName LIKE '%' + @q + '%')
ORDER BY v.BusinessEntityName", new { q });

    /// <summary>
    /// The result is null when no view row has that id. Cancelled or deleted quotations are not
    /// filtered out.
    /// </summary>
    public static Task<long?> ObtenerClienteDelDocumentoAsync(IDbConnection db, long id) =>
        db.ExecuteScalarAsync<long?>("SELECT OwnedBusinessEntityID FROM vwLBSDocCustomerQuoteList WHERE DocumentID = @id", new { id });
}
