/*
 * Counts and lists sales documents whose accounting headers in PolizasLog are missing or do not
 * line up with stamped invoices, so they can be resynchronised. ConteoAsync gives a one-row
 * summary, PendientesAsync picks the document ids to process, and PolizaAsync and
 * EsDeFacturaDeVentaAsync inspect a single header. Every header read is limited to rows whose
 * plStatus and plStatusWeb are both 'A'.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

public static class FacturasResyncDatos
{
    /// <summary>Conteo por categoría de póliza/venta.</summary>
    public static Task<dynamic> ConteoAsync(IDbConnection db)
    {
        // Returns one row of six counts, each limited by the threshold @pendienteVenta on the
        // origin id: active headers, unstamped and stamped sales documents, headers whose document
        // does not exist, headers without a stamped sales document that has a client row, and
        // stamped documents that no active header points at.
        const string sql = """
            DECLARE @pendienteVenta int = 860347;
            SELECT
                (SELECT COUNT(*) FROM BRITEVEX_ADMINPAQ.dbo.PolizasLog
                  WHERE plStatus='A' AND plStatusWeb='A' AND TRY_CONVERT(bigint,documento_origen)>=@pendienteVenta) AS PolizasAplican,
                (SELECT COUNT(*) FROM dbo.documentos
                  WHERE tipo_doc=2 AND estatus<>'TIMBRADO' AND documento_origen>=@pendienteVenta) AS Descartados,
                (SELECT COUNT(*) FROM dbo.documentos
                  WHERE tipo_doc=2 AND estatus='TIMBRADO' AND documento_origen>=@pendienteVenta) AS PortalTimbradas,
                (SELECT COUNT(*) FROM BRITEVEX_ADMINPAQ.dbo.PolizasLog p
                  WHERE p.plStatus='A' AND p.plStatusWeb='A'
                    AND TRY_CONVERT(bigint,p.documento_origen)>=@pendienteVenta
                    AND NOT EXISTS (SELECT 1 FROM dbo.documentos d WHERE d.id=TRY_CONVERT(bigint,p.documento_origen))) AS HuerfanasBandera,
                (SELECT COUNT(*) FROM BRITEVEX_ADMINPAQ.dbo.PolizasLog p
                  WHERE p.plStatus='A' AND p.plStatusWeb='A'
                    AND TRY_CONVERT(bigint,p.documento_origen)>=@pendienteVenta
                    AND NOT EXISTS (SELECT 1 FROM dbo.documentos d JOIN dbo.catalogos c ON c.id=d.cliente_id
                                     WHERE d.id=TRY_CONVERT(bigint,p.documento_origen)
                                       AND d.tipo_doc=2 AND d.estatus='TIMBRADO')) AS BanderaSinVenta,
                (SELECT COUNT(DISTINCT d.id) FROM dbo.documentos d
                  JOIN dbo.catalogos c ON c.id=d.cliente_id
                  WHERE d.tipo_doc=2 AND d.estatus='TIMBRADO' AND d.documento_origen>=@pendienteVenta
                    AND NOT EXISTS (SELECT 1 FROM BRITEVEX_ADMINPAQ.dbo.PolizasLog p
                                     WHERE p.plStatus='A' AND p.plStatusWeb='A'
                                       AND TRY_CONVERT(bigint,p.documento_origen)=d.id)) AS VentaSinPoliza
            """;
        // The non-generic QuerySingleAsync yields a dynamic row whose members are the column
        // aliases.
        return db.QuerySingleAsync(sql);
    }

    /// <summary>Pólizas de venta sin aplicar a venta con filtro, candidatas a re-sincronizar.</summary>
    public static async Task<List<long>> PendientesAsync(IDbConnection db, int limite, int ejercicioDesde,
        string? filtroFacturaCliente)
    {
        string filtro = filtroFacturaCliente ?? string.Empty;
        // DISTINCT collapses several headers for one document into one id, and non-numeric
        // documento_origen becomes NULL and drops out at the join. TOP has no ORDER BY, so which
        // ids come back when more than @lim qualify is not fixed; filtro must continue the WHERE
        // clause, as in DocumentoAsync.
        string sql = $"""
            SELECT TOP (@lim) x.documentId
              FROM (SELECT DISTINCT TRY_CONVERT(bigint, documento_origen) AS documentId
                      FROM BRITEVEX_ADMINPAQ.dbo.PolizasLog
                     WHERE plStatus='A' AND plStatusWeb='A' AND plAno>=@ejDesde) x
              JOIN dbo.documentos d ON d.id=x.documentId
              JOIN dbo.catalogos c ON c.id=d.cliente_id
             WHERE d.tipo_doc=2 AND d.estatus='TIMBRADO'
             {filtro};
            """;
        var ids = await db.QueryAsync<long>(new CommandDefinition(sql,
            new { lim = limite, ejDesde = ejercicioDesde }));
        return ids.ToList();
    }

    /// <summary>Una póliza de venta NO cancelada (identifica el documento y el tipo de póliza).</summary>
    public static Task<dynamic?> PolizaAsync(IDbConnection db, long polizaId)
    {
        // Returns null when the header does not exist or is not active; documentId is the raw
        // documento_origen value, unconverted.
        const string sql = """
            SELECT pl.log_poliza_id AS polizaId, pl.documento_origen AS documentId, pl.plTipoPoliza AS tipoPoliza
              FROM BRITEVEX_ADMINPAQ.dbo.PolizasLog pl
             WHERE pl.log_poliza_id = @pid AND pl.plStatus='A' AND pl.plStatusWeb='A'
            """;
        return db.QueryFirstOrDefaultAsync<dynamic?>(new CommandDefinition(sql, new { pid = polizaId }));
    }

    /// <summary>1 si la póliza de venta trae el Concepto del portal (prefijo "B:").</summary>
    public static Task<int> EsDeFacturaDeVentaAsync(IDbConnection db, long polizaId, string? filtroFacturaCliente)
    {
        string filtro = filtroFacturaCliente ?? string.Empty;
        // The pattern needs 'B:' followed by at least four digits, e.g. 'B:1234x' gives 1 and
        // 'B:12' gives 0. When no active header matches the id and filter, there is no value and
        // ExecuteScalarAsync returns 0.
        string sql = $"""
            SELECT TOP 1 CASE WHEN pl.concepto LIKE 'B:[0-9][0-9][0-9][0-9]%' THEN 1 ELSE 0 END AS v
              FROM BRITEVEX_ADMINPAQ.dbo.PolizasLog pl
             WHERE pl.log_poliza_id = @pid AND pl.plStatus='A' AND pl.plStatusWeb='A'
               {filtro}
            """;
        return db.ExecuteScalarAsync<int>(new CommandDefinition(sql, new { pid = polizaId }));
    }
}
