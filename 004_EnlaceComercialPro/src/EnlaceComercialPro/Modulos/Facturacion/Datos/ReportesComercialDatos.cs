/*
 * Builds and runs read-only SQL reports for the commercial dashboard over docDocument and related
 * tables, each method sending one statement through Dapper and returning typed rows. Every query
 * takes a SqlConnection supplied by the caller and shares the 60-second timeout. The constant
 * stamped-invoice predicate and the Enlace.DocFilters fragments are concatenated into the SQL
 * text, while all caller values travel as Dapper parameters. The methods share no state and can be
 * called in any order.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Facturacion.Modelos;
using Microsoft.Data.SqlClient;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos
{
    /// <summary>
    /// Consultas para los reportes del dashboard comercial.
    /// </summary>
    public static class ReportesComercialDatos
    {
        // Timeout elevado para reportes pesados (rango anual sobre 800k docs).
        public const int TIMEOUT_PESADO = 60;

        // Filtro común: sólo documentos con CFDI timbrado (FolioFiscal no vacío).
        // Esto excluye Cotización e Inventario Inicial y cualquier otro tipo
        // sin timbre.
        private const string WHERE_FACTURADOS = @"EXISTS (SELECT 1 FROM dbo.docDocumentCFD tz WHERE tz.DocumentID = d.DocumentID AND ISNULL(tz.CFDIFolioFiscal, '') <> '')";

        /// <summary>
        /// Only months that have at least one matching invoice produce a row, so gaps are not
        /// zero-filled.
        /// </summary>
        public static async Task<List<FacturadoMesDto>> FacturadoPorMesAsync(SqlConnection db, int meses)
        {
            // The window starts at the current date and time minus @Meses months, so with meses =
            // 12 the oldest month is partial and the current month is still running.
            const string sql = @"
                SELECT
                    YEAR(d.DocumentDate)   AS Anio,
                    MONTH(d.DocumentDate)  AS Mes,
                    SUM(d.TotalAmount)     AS Total,
                    COUNT(*)               AS CantDocs
                FROM dbo.docDocument d
                WHERE d.DocumentDate >= DATEADD(month, -@Meses, GETDATE())
                  AND " + WHERE_FACTURADOS + @"
                  AND " + Enlace.DocFilters.DOMESTIC_INVOICE + @"
                  AND " + Enlace.DocFilters.NOT_CANCELLED + @"
                GROUP BY YEAR(d.DocumentDate), MONTH(d.DocumentDate)
                ORDER BY Anio, Mes;";

            return (await db.QueryAsync<FacturadoMesDto>(
                sql,
                new { Meses = meses },
                commandTimeout: TIMEOUT_PESADO
            )).ToList();
        }

        /// <summary>
        /// A customer with no genCustomer row still appears, because the LEFT JOIN keeps it and
        /// ISNULL shows its code as the name.
        /// </summary>
        public static async Task<List<TopClienteDto>> TopClientesAsync(SqlConnection db, int top, int diasAtras)
        {
            // CustomerName must also be in GROUP BY because it is selected. The window is measured
            // from GETDATE() including the time of day, unlike KpisAsync, which measures from
            // midnight.
            const string sql = @"
                SELECT TOP (@Top)
                    d.CustomerID                          AS Codigo,
                    ISNULL(c.CustomerName, d.CustomerID)  AS Nombre,
                    SUM(d.TotalAmount)                    AS Total,
                    COUNT(*)                              AS CantDocs
                FROM dbo.docDocument d
                LEFT JOIN dbo.genCustomer c ON d.CustomerID = c.CustomerID
                WHERE d.DocumentDate >= DATEADD(day, -@Dias, GETDATE())
                  AND " + WHERE_FACTURADOS + @"
                  AND " + Enlace.DocFilters.DOMESTIC_INVOICE + @"
                  AND " + Enlace.DocFilters.NOT_CANCELLED + @"
                GROUP BY d.CustomerID, c.CustomerName
                ORDER BY Total DESC;";

            return (await db.QueryAsync<TopClienteDto>(
                sql,
                new { Top = top, Dias = diasAtras },
                commandTimeout: TIMEOUT_PESADO
            )).ToList();
        }

        /// <summary>
        /// When anio is null, ISNULL in the SQL falls back to the current year.
        /// </summary>
        public static async Task<List<TopProductoDto>> TopProductosAsync(SqlConnection db, int top, int? anio)
        {
            // Totals are summed from line SubTotal rather than the header TotalAmount, and null
            // SubTotal or Quantity values count as zero. This query uses DocumentStatus =
            // 'AFECTADO' instead of the NOT_CANCELLED fragment.
            const string sql = @"
                SELECT TOP (@Top)
                    dd.EntryConceptKey                                AS Codigo,
                    ISNULL(k.Reference, dd.EntryConceptKey)           AS Nombre,
                    SUM(ISNULL(dd.SubTotal, 0))                       AS Total,
                    SUM(ISNULL(dd.Quantity, 0))                       AS Unidades
                FROM dbo.docDocumentDetail dd
                INNER JOIN dbo.docDocument d ON d.DocumentID = dd.DocumentID
                LEFT  JOIN dbo.invConceptKey k ON k.EntryConceptKey = dd.EntryConceptKey
                WHERE YEAR(d.DocumentDate) = ISNULL(@Anio, YEAR(GETDATE()))
                  AND " + WHERE_FACTURADOS + @"
                  AND " + Enlace.DocFilters.INVOICE_TYPES_FILTER + @"
                  AND d.DocumentStatus = 'AFECTADO'
                GROUP BY dd.EntryConceptKey, k.Reference
                ORDER BY Total DESC;";

            return (await db.QueryAsync<TopProductoDto>(
                sql,
                new { Top = top, Anio = anio },
                commandTimeout: TIMEOUT_PESADO
            )).ToList();
        }

        /// <summary>
        /// Returns documents whose PAC status is one of the two listed values but which still have
        /// no folio fiscal and no final PAC answer. These rows are ordered newest first.
        /// </summary>
        public static async Task<List<CfdiLimboDto>> CfdisEnLimboAsync(SqlConnection db, int diasMinimos, int? diasMaximos)
        {
            // Documents without a docDocumentCFD row are dropped despite the LEFT JOIN, because
            // ISNULL turns their status into an empty string that is not in the IN list. DATEDIFF
            // counts day boundaries, so with diasMinimos = 7 and diasMaximos = null every
            // qualifying document dated at least seven calendar days ago is returned.
            const string sql = @"
                SELECT
                    d.DocumentKey         AS Serie,
                    d.DocumentID          AS Folio,
                    d.DocumentDate        AS Fecha,
                    t.DocumentType        AS Tipo,
                    d.TotalAmount         AS Total,
                    ISNULL(c.PACAuthorizationStatus, '') AS EstatusCFD,
                    c.PACResult           AS PACResult,
                    c.PACDate             AS PACTimestamp,
                    c.CFDIFolioFiscal     AS UUID,
                    DATEDIFF(day, d.DocumentDate, GETDATE()) AS DiasEnLimbo,
                    -- Si la fila está en tsaCFDStorage, ya se generó XML+PDF y solo
                    -- faltan los campos en docDocumentCFD; si no, el original nunca
                    -- generó nada.
                    CASE
                        WHEN s.FileRelativePath IS NOT NULL THEN 'sidecar'
                        ELSE 'sin-CFDI'
                    END AS OrigenLimbo
                FROM dbo.docDocument d
                INNER JOIN dbo.docDocumentType t     ON t.DocumentTypeID = d.DocumentTypeID
                LEFT  JOIN dbo.docDocumentCFD c      ON c.DocumentID    = d.DocumentID
                LEFT  JOIN dbo.tsaCFDStorage   s     ON s.DocumentID    = d.DocumentID
                WHERE ISNULL(c.PACAuthorizationStatus, '') IN ('Enviando al PAC', 'Autorizado por el PAC')
                  AND (ISNULL(c.CFDIFolioFiscal, '') = '' OR ISNULL(c.CFDIFolioFiscal, '-') = '-')
                  AND ISNULL(c.PACResult, '') NOT IN ('Petición aceptada.', 'Petición rechazada.')
                  AND DATEDIFF(day, d.DocumentDate, GETDATE()) >= @Min
                  AND (@Max IS NULL OR DATEDIFF(day, d.DocumentDate, GETDATE()) <= @Max)
                ORDER BY d.DocumentDate DESC;";

            return (await db.QueryAsync<CfdiLimboDto>(
                sql,
                new { Min = diasMinimos, Max = diasMaximos },
                commandTimeout: TIMEOUT_PESADO
            )).ToList();
        }

        /// <summary>
        /// Groups the whole invoice history per customer by how far DueDate lies before today's
        /// date, keeping only customers with some overdue amount.
        /// </summary>
        public static async Task<List<AgingDto>> AgingCxcAsync(SqlConnection db, int top)
        {
            // Buckets use today at midnight. If today is June 30, a DueDate of June 30 is Vigente,
            // May 31 (exactly 30 days ago) is Vencida1_30, and May 30 is Vencida31_60. A null
            // DueDate falls in no bucket but still counts in Total. TotalVencido equals the sum of
            // the three overdue buckets and is the value HAVING checks.
            var sql = @"
                SELECT TOP (@Top)
                    d.CustomerID                                       AS Codigo,
                    ISNULL(c.CustomerName, d.CustomerID)               AS Nombre,
                    ISNULL(c.Email_1, '')                              AS Email,
                    SUM(d.TotalAmount)                                 AS Total,
                    COUNT(*)                                           AS CantDocs,
                    SUM(CASE WHEN d.DueDate >= CAST(GETDATE() AS date)
                             THEN d.TotalAmount ELSE 0 END)            AS Vigente,
                    SUM(CASE WHEN d.DueDate <  CAST(GETDATE() AS date)
                              AND d.DueDate >= DATEADD(day, -30, CAST(GETDATE() AS date))
                             THEN d.TotalAmount ELSE 0 END)            AS Vencida1_30,
                    SUM(CASE WHEN d.DueDate <  DATEADD(day, -30, CAST(GETDATE() AS date))
                              AND d.DueDate >= DATEADD(day, -60, CAST(GETDATE() AS date))
                             THEN d.TotalAmount ELSE 0 END)            AS Vencida31_60,
                    SUM(CASE WHEN d.DueDate <  DATEADD(day, -60, CAST(GETDATE() AS date))
                             THEN d.TotalAmount ELSE 0 END)            AS Vencida61Mas,
                    SUM(CASE WHEN d.DueDate <  CAST(GETDATE() AS date)
                             THEN d.TotalAmount ELSE 0 END)            AS TotalVencido
                FROM dbo.docDocument d
                LEFT JOIN dbo.genCustomer c ON d.CustomerID = c.CustomerID
                WHERE " + WHERE_FACTURADOS + @"
                  AND " + Enlace.DocFilters.INVOICE_TYPES_FILTER + @"
                  AND " + Enlace.DocFilters.NOT_CANCELLED + @"
                GROUP BY d.CustomerID, c.CustomerName, c.Email_1
                HAVING SUM(CASE WHEN d.DueDate < CAST(GETDATE() AS date)
                                THEN d.TotalAmount ELSE 0 END) > 0
                ORDER BY TotalVencido DESC;";

            return (await db.QueryAsync<AgingDto>(
                sql,
                new { Top = top },
                commandTimeout: TIMEOUT_PESADO
            )).ToList();
        }

        /// <summary>
        /// An aggregate with no GROUP BY always yields exactly one row, even when nothing matches.
        /// </summary>
        public static async Task<KpisDto> KpisAsync(SqlConnection db, int diasAtras)
        {
            // With zero matches, ISNULL returns 0 for the total and NULLIF avoids division by
            // zero, so the ticket is 0. For three invoices totalling 900, TicketPromedio is 300.
            // ClientesActivos comes from a second scan of docDocument under its own alias d, which
            // shadows the outer d so the concatenated filters apply to the subquery's rows.
            var sql = @"
                SELECT
                    ISNULL(SUM(d.TotalAmount), 0)                                     AS FacturacionTotal,
                    COUNT(*)                                                          AS CantidadFacturas,
                    CAST(ISNULL(SUM(d.TotalAmount) / NULLIF(COUNT(*), 0), 0) AS money) AS TicketPromedio,
                    (SELECT COUNT(DISTINCT d.CustomerID)
                       FROM dbo.docDocument d
                      WHERE d.DocumentDate >= DATEADD(day, -@Dias, CAST(GETDATE() AS date))
                        AND " + WHERE_FACTURADOS + @"
                        AND " + Enlace.DocFilters.INVOICE_TYPES_FILTER + @"
                        AND " + Enlace.DocFilters.NOT_CANCELLED + @"
                    )                                                                 AS ClientesActivos
                FROM dbo.docDocument d
                WHERE d.DocumentDate >= DATEADD(day, -@Dias, CAST(GETDATE() AS date))
                  AND " + WHERE_FACTURADOS + @"
                  AND " + Enlace.DocFilters.INVOICE_TYPES_FILTER + @"
                  AND " + Enlace.DocFilters.NOT_CANCELLED + @";";

            var kpis = await db.QueryFirstOrDefaultAsync<KpisDto>(
                sql,
                new { Dias = diasAtras },
                commandTimeout: TIMEOUT_PESADO
            );

            // Falls back to an empty KpisDto so callers never receive null.
            return kpis ?? new KpisDto();
        }
    }
}
