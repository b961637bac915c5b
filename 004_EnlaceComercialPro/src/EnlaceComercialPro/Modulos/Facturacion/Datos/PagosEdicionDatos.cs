/*
 * Supports changing a receipt's date and cancelling it. EstadoParaFechaAsync and
 * CobroParaCancelarAsync read the current state into the two row classes. CandadoFechaAsync and
 * RevisionFechaAsync check, on the caller's transaction, whether closed periods or financial
 * operations are involved. CambiarFechaAsync writes the new date.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

public static class PagosEdicionDatos
{
    /// <summary>
    /// FechaAnterior is the latest timestamp among non-deleted pago stamp actions linked through
    /// the receipt's cash transfer rows, or null when there is none; a NULL Cancelado reads as 0.
    /// </summary>
    public static Task<EstadoCobroFecha?> EstadoParaFechaAsync(IDbConnection db, long docId) => db.QueryFirstOrDefaultAsync<EstadoCobroFecha>(
            @"SELECT d.Id, ISNULL(d.Cancelado,0) AS Cancelado, d.Uuid, d.Folio,
                     (SELECT TOP 1 sa.Timestamp FROM etr.CashTransferDocuments m
                      JOIN base.StampActions sa ON sa.Id = m.StampActionID
                      WHERE m.DocumentID = d.Id AND sa.TipoDocumento = 'pago' AND sa.Eliminado = 0
                      ORDER BY sa.Timestamp DESC) AS FechaAnterior
              FROM etr.Documents d WHERE d.Id = @docId;", new { docId });

    /// <summary>
    /// Returns 1 when a non-deleted entry in a closed period has TEXTO starting with the id and a
    /// colon; for docId 812, 812:… matches but 8120:… does not.
    /// </summary>
    public static Task<int> CandadoFechaAsync(IDbConnection db, IDbTransaction tx, long docId) => db.ExecuteScalarAsync<int>(
            @"SELECT CASE WHEN EXISTS (SELECT 1
                              FROM contabilidad.POLIZA p INNER JOIN contabilidad.PERIODOS o ON o.Id = p.IDPERIODO
                              WHERE p.Eliminado = 0 AND o.Cerrado = 1
                                AND p.TEXTO LIKE @res + N':%')
                         THEN 1 ELSE 0 END;", new { res = docId.ToString() }, tx);

    /// <summary>
    /// Takes the lowest-Id operation whose Metadata starts with exo:{docId} not followed by a digit, or one that belongs to
    /// the receipt's cash transfers and has no colon in its Metadata. attempts is 0 when there is
    /// no job state, and with no match the default tuple comes back with a null tipo.
    /// </summary>
    public static Task<(string tipo, int attempts, DateTime? lastAttempt)> RevisionFechaAsync(IDbConnection db, IDbTransaction tx, long docId)
    {
        var kw = $"exo:{docId}";
        return db.QueryFirstOrDefaultAsync<(string, int, DateTime?)>(
            @"SELECT TOP 1 fo.OperationTypeCode AS tipo, COALESCE(js.AttemptCount,0) AS attempts, js.LastAttemptAt AS lastAttempt
               FROM base.FinancialOperations fo LEFT JOIN base.FinancialOperationJobStates js ON js.FinancialOperationId = fo.Id
               WHERE (fo.Metadata LIKE @ref + N'%' AND fo.Metadata NOT LIKE @ref + N'[0-9]%')
                  OR (fo.DocumentId IN (SELECT DISTINCT CashTransferId FROM etr.CashTransferDocuments WHERE DocumentId = @docId AND CashTransferId IS NOT NULL)
                      AND (fo.Metadata IS NULL OR fo.Metadata NOT LIKE '%:%'))
               ORDER BY fo.Id ASC;", new { docId, @ref = kw }, tx);
    }

    /// <summary>
    /// Updates finanzas.Pagos before etr.Documents; passing a tx keeps both updates in one unit,
    /// while with a null tx each statement runs on its own.
    /// </summary>
    public static async Task CambiarFechaAsync(IDbConnection db, IDbTransaction? tx, long docId, DateTime nuevaFecha)
    {
        await db.ExecuteAsync($"UPDATE finanzas.Pagos SET FechaPago = @fecha WHERE DocumentoId = @docId;", new { docId, fecha = nuevaFecha }, tx);
        await db.ExecuteAsync($"UPDATE etr.Documents SET FechaEmision = @fecha WHERE Id = @docId;", new { docId, fecha = nuevaFecha }, tx);
    }

    /// <summary>
    /// A NULL Cancelado or Eliminado reads as 0; an unknown id returns null.
    /// </summary>
    public static Task<CobroCancelarRow?> CobroParaCancelarAsync(IDbConnection db, long docId) => db.QueryFirstOrDefaultAsync<CobroCancelarRow>(
            @"SELECT d.Id, d.Folio, d.Uuid, ISNULL(d.Cancelado,0) AS Cancelado, ISNULL(d.Eliminado,0) AS Eliminado
              FROM etr.Documents d WHERE d.Id = @docId;", new { docId });
    public sealed class EstadoCobroFecha
    {
        public long Id { get; set; }
        public int Cancelado { get; set; }
        public string? Uuid { get; set; }
        public string? Folio { get; set; }
        public DateTime? FechaAnterior { get; set; }
    }

    public sealed class CobroCancelarRow
    {
        public long Id { get; set; }
        public string? Folio { get; set; }
        public string? Uuid { get; set; }
        public int Cancelado { get; set; }
        public int Eliminado { get; set; }
    }
}
