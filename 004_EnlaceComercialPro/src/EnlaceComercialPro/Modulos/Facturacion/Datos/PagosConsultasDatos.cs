/*
 * Builds the read queries behind the payment-receipt screens: documents of type P in
 * etr.Documents, plus their lines, taxes, relations and tracking state. ListarAsync and
 * ContarAsync share the WHERE fragments from Whe and Wcl, so a page and its total count always
 * apply the same filters. Every other method reads one document by id and returns null or an empty
 * sequence when nothing matches. Filter values always travel as parameters; only fixed SQL
 * fragments are concatenated into the text.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

public static class PagosConsultasDatos
{
    /// <summary>
    /// A ClienteId of zero or less turns the client filter off, and so does a null or empty Search
    /// for the text filter; Ini is inclusive and Fin exclusive, so a Fin at midnight leaves out
    /// that day's receipts.
    /// </summary>
    public sealed record FiltroCobros(int ClienteId, DateTime? Ini, DateTime? Fin, string Search);

    /// <summary>
    /// Adds only the date conditions whose bound is set; with both null it returns an empty string
    /// and the query spans all dates.
    /// </summary>
    private static string Whe(FiltroCobros f)
    {
        var w = "";
        if (f.Ini is not null) w += " AND d.FechaEmision >= @ini";
        if (f.Fin is not null) w += " AND d.FechaEmision < @fin";
        return w;
    }
    private static string Wcl(FiltroCobros f)
    {
        var w = "";
        if (f.ClienteId > 0) w += " AND d.ClienteId = @clienteId";
        // One term is tried as a substring of series, folio, receiver name and UUID, and as an
        // exact cash transfer id; TRY_CONVERT yields NULL for non-numeric text, so "abc" matches
        // only the text columns while "123" can also hit CashTransferId 123.
        if (!string.IsNullOrEmpty(f.Search)) w += " AND (d.Serie LIKE N'%' + @search + N'%' OR d.Folio LIKE N'%' + @search + N'%' OR d.ReceptorNombre LIKE N'%' + @search + N'%' OR d.Uuid LIKE N'%' + @search + N'%' OR m.CashTransferId = TRY_CONVERT(bigint, @search))";
        return w;
    }

    /// <summary>
    /// Returns one page, newest first, with Id as tie-breaker so paging stays stable among receipts
    /// issued at the same moment; offset 40 and limit 20 return rows 41 to 60. Cobrado and Pagado
    /// both hold the non-deleted finanzas.Pagos amounts plus the etr.DocumentPayments amounts, or 0
    /// when there are none. TotalP is always NULL, and TipoCambioFactura is set only for USD or
    /// USA. BackupPagoUuid is the lowest-Id payment row with a stamp action or UUID, and is filled
    /// only once the receipt itself has a UUID.
    /// </summary>
    public static Task<IEnumerable<dynamic>> ListarAsync(IDbConnection db, FiltroCobros f, int offset, int limit)
        => db.QueryAsync(@"
            SELECT d.Id, d.Serie, d.Folio, d.FechaEmision, d.ReceptorNombre, d.ClienteId, d.Total, d.Impuestos,
                   d.Uuid, d.Estatus, d.Cancelado, CONVERT(int, ISNULL(d.Publicado,0)) AS Publicado, d.Moneda, d.TipoCambio, d.MonedaPago, d.TipoCambioPago,
                   d.AlmacenId, e.NOMBRECOMERCIAL AS Sucursal, alm.Name AS Almacen, m.CashTransferId, m.Registrado, ped.Folio AS PedidoFolio,
                   CONVERT(decimal(18,2), NULL) AS TotalP, CONVERT(decimal(18,2), ISNULL(pa.Cobrado,0)) AS Cobrado, CONVERT(decimal(18,2), ISNULL(pa.Cobrado,0)) AS Pagado,
                   CONVERT(decimal(18,2), CASE WHEN d.Moneda IN (N'USD', N'USA') THEN d.TipoCambio ELSE NULL END) AS TipoCambioFactura,
                   cat.id AS CatalogoFlujoId,
                   fo.Id AS FinalOpId, fo.OperationStatusId AS FinalOpStatusId, fo.Metadata AS FinalOpMetadata,
                   js.Status AS JobStatus, js.AttemptCount AS JobAttempts,
                   fp.Uuid AS BackupPagoUuid
            FROM etr.Documents d
            LEFT JOIN pos.Empresa        e   ON e.ID      = d.AlmacenId
            LEFT JOIN base.ApplicationDatabases alm ON alm.Id = d.AlmacenId
            LEFT JOIN etr.CashTransferDocuments m ON m.DocumentId = d.Id
            LEFT JOIN ven.Pedidos        ped ON ped.Id    = d.PedidoId
            LEFT JOIN (SELECT t.DocumentoId, SUM(CONVERT(decimal(18,4), t.Monto)) AS Cobrado FROM (
                         SELECT DocumentoId, Monto FROM finanzas.Pagos WHERE Eliminado = 0
                         UNION ALL
                         SELECT DocumentoPadreId AS DocumentoId, Importe AS Monto FROM etr.DocumentPayments
                       ) t GROUP BY t.DocumentoId) pa ON pa.DocumentoId = d.Id
            LEFT JOIN base.AccountingDocumentFlowCatalogs cat ON cat.idDocument = d.Id
            LEFT JOIN base.FinancialOperations           fo  ON fo.DocumentId = d.Id
            LEFT JOIN base.FinancialOperationJobStates   js  ON js.FinancialOperationId = fo.Id
            OUTER APPLY (SELECT TOP 1 dpp.Uuid FROM etr.DocumentPayments dpp WHERE dpp.DocumentoPadreId = d.Id AND d.Uuid IS NOT NULL AND (dpp.StampActionId IS NOT NULL OR dpp.Uuid IS NOT NULL) ORDER BY dpp.Id) fp
            WHERE d.TipoDocumento = N'P'" + Whe(f) + Wcl(f) + @"
            ORDER BY d.FechaEmision DESC, d.Id DESC OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY;",
            new { ini = (object?)f.Ini ?? DBNull.Value, fin = (object?)f.Fin ?? DBNull.Value,
                  clienteId = f.ClienteId, search = f.Search, offset, limit });

    /// <summary>
    /// Uses the same fragments and parameters as ListarAsync; the join to etr.CashTransferDocuments
    /// must stay because the search condition refers to m.CashTransferId.
    /// </summary>
    public static Task<int> ContarAsync(IDbConnection db, FiltroCobros f)
        => db.ExecuteScalarAsync<int>(@"
            SELECT COUNT(*) FROM etr.Documents d LEFT JOIN etr.CashTransferDocuments m ON m.DocumentId = d.Id WHERE d.TipoDocumento = N'P'" + Whe(f) + Wcl(f) + ";",
            new { ini = (object?)f.Ini ?? DBNull.Value, fin = (object?)f.Fin ?? DBNull.Value, clienteId = f.ClienteId, search = f.Search });

    /// <summary>
    /// Returns each distinct pair of client id and receiver name, sorted by name, so a client
    /// recorded under two names appears twice.
    /// </summary>
    public static Task<IEnumerable<dynamic>> ClientesAsync(IDbConnection db, long? coerced) => db.QueryAsync(@"
            SELECT DISTINCT d.ClienteId, d.ReceptorNombre FROM etr.Documents d
            WHERE d.TipoDocumento = N'P' AND d.ClienteId IS NOT NULL ORDER BY d.ReceptorNombre;", new { coerced });

    /// <summary>
    /// Returns null for an unknown id. For a receipt with a UUID, FechaTimbrado takes the first
    /// non-null of sa.Timestamp, FechaEmision and FechaCreacion; without a UUID it is FechaEmision.
    /// </summary>
    public static Task<dynamic?> DocumentoAsync(IDbConnection db, long id) => db.QueryFirstOrDefaultAsync(@"
            SELECT d.*, e.NOMBRECOMERCIAL AS Sucursal, alm.Name AS Almacen, m.CashTransferId, m.Registrado,
                   m.FSolicitado, m.FEjecutado, ped.Folio AS PedidoFolio, d.Id AS DocumentId, d.TipoCambio AS TipoCambioFactura,
                   d.FechaEmision AS FechaFactura, d.FechaEmision AS _FechaFactura,
                   d.FechaCreacion AS FechaCreacionFactura, d.FechaFinalizado AS FechaFinalizadoFactura,
                   CASE WHEN d.Uuid IS NOT NULL THEN COALESCE(sa.Timestamp, d.FechaEmision, d.FechaCreacion)
                        ELSE d.FechaEmision END AS FechaTimbrado
            FROM etr.Documents d
            OUTER APPLY (SELECT TOP 1 s.Timestamp FROM etr.DocumentPayments dpp JOIN base.StampActions s ON s.Id = dpp.StampActionId WHERE dpp.DocumentoPadreId = d.Id ORDER BY dpp.Id) sa
            LEFT JOIN pos.Empresa e   ON e.ID      = d.AlmacenId
            LEFT JOIN base.ApplicationDatabases alm ON alm.Id = d.AlmacenId
            LEFT JOIN etr.CashTransferDocuments m ON m.DocumentId = d.Id
            LEFT JOIN ven.Pedidos        ped ON ped.Id    = d.PedidoId
            WHERE d.Id = @id;", new { id });

    /// <summary>
    /// Repeats the document's currency and exchange rate on every line, in Renglon order.
    /// </summary>
    public static Task<IEnumerable<dynamic>> PartidasAsync(IDbConnection db, long id) => db.QueryAsync(@"
            SELECT p.Renglon, p.Cantidad, p.Descripcion, p.PrecioTotal, p.Iva,
                   d.Moneda, d.TipoCambio
            FROM etr.DocumentPartidas p
            LEFT JOIN etr.Documents d ON d.Id = p.DocumentoId
            WHERE p.DocumentoId = @id
            ORDER BY p.Renglon;", new { id });

    public static Task<IEnumerable<dynamic>> ImpuestosAsync(IDbConnection db, long id) => db.QueryAsync(@"
            SELECT Impuesto, TasaOCuota, Importe FROM etr.DocumentTaxes WHERE DocumentoId = @id;", new { id });
    public static Task<IEnumerable<dynamic>> RelacionesAsync(IDbConnection db, long id) => db.QueryAsync(@"
            SELECT Uuid, TipoDocumentoRelacion, TipoRelacion FROM etr.DocumentRelations WHERE DocumentoId = @id;", new { id });

    /// <summary>
    /// Yields null both when the document is missing and when its UsuarioId is null.
    /// </summary>
    public static Task<long?> DuenoAsync(IDbConnection db, long id) =>
        db.QueryFirstOrDefaultAsync<long?>("SELECT UsuarioId FROM etr.Documents WHERE Id = @id;", new { id });

    /// <summary>
    /// The id here is an etr.DocumentPayments row, not an etr.Documents id. The parent's series and
    /// folio come through DocumentoPadreId, and Folio falls back to the payment UUID when no
    /// finanzas.Pagos row links to it.
    /// </summary>
    public static Task<dynamic?> RastrearAsync(IDbConnection db, long id)
        => db.QueryFirstOrDefaultAsync(@"
            SELECT pd.Id, pd.Uuid, pd.Estatus, pd.Cancelado,
                   pd.StampActionId,
                   sa.OperationStatusId AS ActionStatusId,
                   sa.TipoDocumentoId,
                   sa.Timestamp,
                   pd.RetryCount,
                   pd.StatusUpdatedAt,
                   sa.Metadata,
                   fo.Id AS FinalOpId,
                   fo.OperationStatusId AS FinalOpStatusId,
                   fo.Metadata AS FinalOpMetadata,
                   fo.CreatedAt AS FinalOpCreatedAt,
                   fo.UpdatedAt AS FinalOpUpdatedAt,
                   js.Status AS JobStatus,
                   js.AttemptCount AS JobAttempts,
                   js.LastAttemptAt AS JobLastAttemptAt,
                   js.LastError AS JobLastError,
                   js.AdditionalData AS JobAdditionalData,
                   COALESCE(p.Folio, pd.Uuid) AS Folio,
                   pd.ImporteCobro,
                   f.Serie AS FacturaSerie, f.Folio AS FacturaFolio
            FROM etr.DocumentPayments pd
            LEFT JOIN etr.Documents f ON f.Id = pd.DocumentoPadreId
            LEFT JOIN base.StampActions sa ON sa.Id = pd.StampActionId
            LEFT JOIN base.FinancialOperations fo ON fo.DocumentId = pd.Id
            LEFT JOIN base.FinancialOperationJobStates js ON js.FinancialOperationId = fo.Id
            LEFT JOIN finanzas.Pagos p ON p.FinanceOperationId = pd.Id
            WHERE pd.Id = @id;", new { id });
}
