/*
 * Serves reads of sales documents with TipoDocumento 3: a paged, filtered list with its total
 * count, one header, its lines, a customer picker, the issuer row, ticket template paths and a
 * document's customer. User values always travel as Dapper parameters. Only fixed SQL fragments
 * are joined into the text, chosen by which filters are present. The list and the header share one
 * projection, so callers see the same column aliases in both.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

public static class VentasSdkDatos
{
    public static async Task<(List<object> rows, int count)> ListarAsync(
        IDbConnection db, int offset, int limit, DateTime? fromDt, DateTime? toDt,
        long? clienteId, string folio, string search)
    {
        // Dates form a half-open range, with fromDt inclusive and toDt exclusive. A whole day is
        // covered by passing its midnight as fromDt and the next midnight as toDt. Either bound
        // may be given alone.
        var whereDate = "";
        if (fromDt.HasValue && toDt.HasValue) whereDate = " AND doc.FechaDocumento >= @fromDt AND doc.FechaDocumento < @toDt";
        else if (fromDt.HasValue)             whereDate = " AND doc.FechaDocumento >= @fromDt";
        else if (toDt.HasValue)              whereDate = " AND doc.FechaDocumento < @toDt";
        // Only a positive id filters. A null, 0 or negative id lists every customer, and a null id
        // is still sent as 0.
        var whereCliente = clienteId is > 0 ? " AND doc.ClaveCliente = @cli" : "";
        var whereFolio   = string.IsNullOrWhiteSpace(folio) ? "" : " AND doc.FolioDocumento = @folio";
        // Matches a substring of the customer name or of the folio as text. The % signs are added
        // inside SQL around the parameter, so % or _ typed by the user still work as LIKE
        // wildcards.
        var whereSearch = string.IsNullOrWhiteSpace(search) ? "" :
            " AND (cli.NombreOFactura LIKE N'%' + @search + '%' OR CAST(doc.FolioDocumento AS VARCHAR(20)) LIKE '%' + @search + '%')";
        // One batch holds two statements: the page, newest ClaveDocumento first, then a count
        // using the same joins and filters but no paging. With offset 40 and limit 20 the first
        // statement returns rows 41 to 60, and the count gives the full total for the pager.
        var sql = "SELECT doc.ClaveDocumento AS id, doc.FolioDocumento AS folio, doc.FechaDocumento AS fecha," +
                  "ISNULL(CONVERT(int, doc.ClaveModoFactura), 1) AS estatus, cli.ClaveCliente AS clienteId," +
                  "ISNULL(cli.NombreOFactura, '') AS cliente, cli.RFC AS rfc," +
                  "ISNULL(doc.AfectaInventario, 0) AS tipo, ISNULL(doc.ImporteTotal, 0) AS total," +
                  "ISNULL(doc.MetodoPago, 'PUE') AS metodoPago, doc.Comentario AS concepto, u.NombreCompleto AS usuario, " +
                  "CAST(ISNULL(doc.SinCFD, 0) AS BIT) AS esFiscal, " +
                  "CAST(doc.Autorizado AS BIT) AS cancelado, doc.TipoDocumento AS ctn " +
                  "FROM dbo.Documentos doc LEFT OUTER JOIN dbo.Clientes cli ON doc.ClaveCliente = cli.ClaveCliente " +
                  "LEFT OUTER JOIN dbo.Usuarios u ON doc.ClaveUsuario = u.ClaveUsuario " +
                  "WHERE doc.TipoDocumento = 3 " + whereDate + whereCliente + whereFolio + whereSearch +
                  " ORDER BY doc.ClaveDocumento DESC OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY;" +
                  "SELECT COUNT(*) FROM dbo.Documentos doc LEFT OUTER JOIN dbo.Clientes cli " +
                  "ON doc.ClaveCliente = cli.ClaveCliente LEFT OUTER JOIN dbo.Usuarios u " +
                  "ON doc.ClaveUsuario = u.ClaveUsuario WHERE doc.TipoDocumento = 3 " +
                  whereDate + whereCliente + whereFolio + whereSearch + ";";
        using var multi = await db.QueryMultipleAsync(sql,
            new { offset, limit,
                  fromDt, toDt,
                  cli = clienteId ?? 0L,
                  folio,
                  search });
        // Results are read in batch order, page rows first, then the single count. The reader is
        // disposed when the method returns.
        var rows = (await multi.ReadAsync<dynamic>()).ToList<object>();
        var count = await multi.ReadSingleAsync<int>();
        return (rows, count);
    }

    /// <summary>
    /// Uses the list's projection for one document, but also requires SinCFD = 1. It returns null
    /// for an unknown id, another document type or a document without that flag.
    /// </summary>
    public static Task<object?> CabeceraAsync(IDbConnection db, long id) =>
        db.QueryFirstOrDefaultAsync<object>(
            "SELECT doc.ClaveDocumento AS id, doc.FolioDocumento AS folio, doc.FechaDocumento AS fecha," +
            "ISNULL(CONVERT(int, doc.ClaveModoFactura), 1) AS estatus, cli.ClaveCliente AS clienteId," +
            "ISNULL(cli.NombreOFactura, '') AS cliente, cli.RFC AS rfc," +
            "ISNULL(doc.AfectaInventario, 0) AS tipo, ISNULL(doc.ImporteTotal, 0) AS total," +
            "ISNULL(doc.MetodoPago, 'PUE') AS metodoPago, doc.Comentario AS concepto, u.NombreCompleto AS usuario, " +
            "CAST(ISNULL(doc.SinCFD, 0) AS BIT) AS esFiscal, " +
            "CAST(doc.Autorizado AS BIT) AS cancelado, doc.TipoDocumento AS ctn " +
            "FROM dbo.Documentos doc LEFT OUTER JOIN dbo.Clientes cli ON doc.ClaveCliente = cli.ClaveCliente " +
            "LEFT OUTER JOIN dbo.Usuarios u ON doc.ClaveUsuario = u.ClaveUsuario " +
            "WHERE doc.ClaveDocumento = @id AND doc.TipoDocumento = 3 AND doc.SinCFD = 1;",
            new { id });

    /// <summary>
    /// The product name falls back to the line's own ConceptoDescripcion when the joined product is
    /// missing or its name is null. An unknown id gives an empty list.
    /// </summary>
    public static async Task<List<object>> PartidasAsync(IDbConnection db, long id) =>
        (await db.QueryAsync<dynamic>(
            "SELECT c.ClaveConcepto AS id, c.ClaveProducto AS productoId," +
            "ISNULL(p.Nombre, c.ConceptoDescripcion) AS producto, p.Clave AS sku, c.CantidadPartida AS cantidad," +
            "c.PrecioUnitario AS precio, c.IvaTasa1 AS ivaTasa, c.CodigoSAT AS clave_sat, c.ClaveUnidad FROM dbo.DocumentosConceptos c " +
            "LEFT OUTER JOIN dbo.Productos p ON c.ClaveProducto = p.ClaveProducto WHERE c.ClaveDocumento = @id;", new { id })).ToList<object>();

    /// <summary>
    /// The customer picker returns at most 20 customers whose name or RFC contains q, sorted by
    /// name.
    /// </summary>
    public static Task<IEnumerable<object>> ClientesFiltroAsync(IDbConnection db, string q) =>
        db.QueryAsync<object>(
            "SELECT TOP 20 ClaveCliente AS id,NombreOFactura AS nombre,RFC AS rfc " +
            "FROM dbo.Clientes WHERE NombreOFactura LIKE '%'+@q+'%' OR RFC LIKE '%'+@q+'%' " +
            "ORDER BY NombreOFactura", new { q });

    /// <summary>
    /// Runs the SQL text held in CfdiSdkDatos.ConfigEmisorSql, ends it with a semicolon and returns
    /// the first row or null.
    /// </summary>
    public static Task<object?> EmisorAsync(IDbConnection db) =>
        db.QueryFirstOrDefaultAsync<object>($"{CfdiSdkDatos.ConfigEmisorSql};");

    /// <summary>
    /// The batch has two SELECTs, but QueryFirstOrDefaultAsync takes the first row of the first
    /// result set, the DocumentosTipos query. It returns null when no row there matches t.
    /// </summary>
    public static Task<string?> PlantillaVentaPorNombreAsync(IDbConnection db, int t) =>
        db.QueryFirstOrDefaultAsync<string>(
            "SELECT RutaPlantillaTicket FROM dbo.DocumentosTipos WHERE TipoDocumento = @t; " +
            "SELECT RutaPlantillaTicket FROM dbo.FisDocumentosTipos WHERE TipoDocumento = @t;", new {  t = t });

    /// <summary>
    /// Sends the same batch as PlantillaVentaPorNombreAsync and gives the same result.
    /// </summary>
    public static Task<string?> PlantillaPorTipoAsync(IDbConnection db, int t) =>
        db.QueryFirstOrDefaultAsync<string>(
            "SELECT RutaPlantillaTicket FROM dbo.DocumentosTipos WHERE TipoDocumento = @t; " +
            "SELECT RutaPlantillaTicket FROM dbo.FisDocumentosTipos WHERE TipoDocumento = @t;", new { t = t });

    /// <summary>
    /// Returns null when the document doesn't exist or its ClaveCliente is null.
    /// </summary>
    public static Task<long?> ClienteDelDocumentoAsync(IDbConnection db, long id) =>
        db.ExecuteScalarAsync<long?>("SELECT ClaveCliente FROM dbo.Documentos WHERE ClaveDocumento=@id;", new { id });
}
