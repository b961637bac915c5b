/*
 * Serves two read-only GET endpoints that query SQL Server through Dapper. Listar turns the query
 * string into a paged invoice query. It resolves the client id, parses an optional date range and
 * search text into SQL fragments, then fetches one page ordered newest first. On the first page
 * only, it runs a matching count query built from the same fragments and returns the total and the
 * query time in response headers. GetGridColumns returns the grid column definitions for a fixed
 * module.
 */
using Dapper;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Diagnostics;

namespace EnlaceComercialPro.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        [HttpGet("listar")]
        public async Task<IActionResult> Listar(int clienteId, int offset = 0, int limit = 50, string inicio = "", string fin = "", string search = "")
        {
            // When CoerceClienteId yields null, clienteId becomes 0, and the SQL condition
            // "@clienteId = 0 OR ..." then drops the per-client restriction.
            var safeId = Services.ClienteOwnershipValidator.CoerceClienteId(User, clienteId);
            clienteId = safeId.HasValue ? (int)safeId.Value : 0;
            // The stopwatch covers parsing, connection and the page query. It is stopped before
            // the count query, so X-Query-Ms does not include the count.
            var sw = Stopwatch.StartNew();
            try
            {
                // Declared with using, so the connection is disposed when the try block exits.
                // Dapper opens a closed connection for each call.
                using var db = new SqlConnection(_connectionString);
                
                DateTime? parsedIni = null;
                DateTime? parsedFin = null;

                if (!string.IsNullOrEmpty(inicio))
                {
                    // The exact yyyy-MM-dd form is tried first. The fallback TryParse uses the
                    // server's current culture. If both fail, parsedIni stays null.
                    if (DateTime.TryParseExact(inicio, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out var d1))
                        parsedIni = d1;
                    else if (DateTime.TryParse(inicio, out var d2))
                        parsedIni = d2;
                    
                    // A parsed year below 1900, such as 0001-01-01, is discarded, so the query
                    // falls back to the one-month default.
                    if (parsedIni.HasValue && parsedIni.Value.Year < 1900)
                        parsedIni = null;
                }

                if (!string.IsNullOrEmpty(fin))
                {
                    // The end date becomes the last whole second of that day: a day D becomes D
                    // 00:00:00 plus one day minus one second, which is D 23:59:59.
                    if (DateTime.TryParseExact(fin, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out var d3))
                        // Incluimos todo el día final!
                        parsedFin = d3.Date.AddDays(1).AddSeconds(-1);
                    else if(DateTime.TryParse(fin, out var d4))
                        parsedFin = d4.Date.AddDays(1).AddSeconds(-1);

                    if (parsedFin.HasValue && parsedFin.Value.Year < 1900)
                        parsedFin = null;
                }

                // Por defecto solo se buscan facturas creadas durante el último mes.
                string dateFilter = "d.CreatedOn >= DATEADD(MONTH, -1, GETDATE())"; 
                
                // Si el usuario manda fechas explícitas (ej: Año pasado), apagamos el reloj de 1 mes
                // y buscamos estrictamente dentro de esos límites dados por CreatedOn.
                if (parsedIni.HasValue && parsedFin.HasValue)
                {
                    // Both bounds must parse. If only one does, the one-month default stays and
                    // the parsed bound is sent as a parameter that the SQL never references.
                    dateFilter = "d.CreatedOn >= @ini AND d.CreatedOn <= @fin";
                }

                // Left empty when there is no search. Otherwise the fragment starts with AND and
                // is appended to the outer WHERE.
                string searchFilter = "";
                if (!string.IsNullOrEmpty(search))
                {
                    // The text travels as the @search parameter. Any % or _ the user types still
                    // acts as a LIKE wildcard.
                    searchFilter = "AND (v.DocFolio LIKE '%' + @search + '%' OR v.BusinessEntityName LIKE '%' + @search + '%' OR v.RFC LIKE '%' + @search + '%')";
                }

                // Only the two fixed fragments are interpolated. The CTE narrows docDocument by
                // date before the view join. OUTER APPLY takes the highest non-deleted PolizaID,
                // or NULL, which gives TienePoliza = 0. In the status CASE the first matching
                // branch wins, so a cancelled invoice with a UUID reports 'Cancelado'. DocumentID
                // breaks CreatedOn ties so paging stays stable. SQL Server rejects a negative
                // OFFSET or a FETCH of zero or less, which lands in the 500 handler.
                var sql = $@"
                    WITH FacturasFiltradas AS (
                        SELECT d.DocumentID, d.CreatedOn, d.CancelledOn, d.Custom1
                        FROM docDocument d WITH(NOLOCK)
                        WHERE d.DeletedOn IS NULL
                          AND {dateFilter}
                    )
                    SELECT
                        v.DocumentID, v.DocFolio, v.DateDocument, d.CreatedOn,
                        v.BusinessEntityID, v.BusinessEntityName,
                        d.CancelledOn,
                        v.Total AS TotalReal,
                        CASE WHEN v.Cancelled = 0 THEN v.Total ELSE 0 END AS Total,
                        v.Balance, v.SubTotal, v.TotalTax, v.TotalDiscount, v.TotalRetention, v.TotalCost,
                        v.TotalPaid, v.TotalMN,
                        v.RFC, v.Currency, v.Rate,
                        v.Title, v.Comments, v.SalesRep, v.DepotName, v.Sucursal,
                        v.PaymentTermName, v.StatusPaidName, v.DiscountGlobalPerc,
                        v.StateProvince,
                        v.BusinessEntityPhone, v.BusinessEntityEmail,
                        v.MainContactName, v.MainContactPhone, v.MainContactEmail,
                        v.UUID, v.CFDStatusName, v.[Estatus SAT] AS EstatusSATPortal,
                        v.[Fecha SAT] AS FechaSAT, v.[Total SAT] AS TotalSAT,
                        v.[Fecha Canc] AS FechaCancelacion, v.[Fecha CancSAT] AS FechaCancelacionSAT,
                        v.CancelApprovalStatus, v.CFDiCancellationReason,
                        v.Anexo20Ver, v.CostCenterName, v.ProjectName,
                        v.XML AS TieneXML, v.PDF AS TienePDF,
                        v.Cancelled AS EsCancelada, v.Printed AS Impresa,
                        v.DateDocDelivery,
                        d.Custom1 AS OrigenPortal,
                        CASE
                            WHEN v.Deleted = 1 THEN 'Eliminado'
                            WHEN v.Cancelled = 1 THEN 'Cancelado'
                            WHEN v.CFDStatusID IS NULL OR v.CFDStatusID = 0 THEN 'Borrador'
                            WHEN v.[Estatus SAT] IS NOT NULL AND v.[Estatus SAT] <> '' THEN v.[Estatus SAT]
                            WHEN v.UUID IS NOT NULL AND v.UUID <> '' THEN 'Vigente'
                            ELSE 'Pendiente'
                        END as EstatusSAT,
                        CASE WHEN pol.PolizaID IS NOT NULL THEN 1 ELSE 0 END AS TienePoliza,
                        pol.PolizaID
                    FROM FacturasFiltradas d
                    INNER JOIN vwLBSDocCustomerInvoiceList v WITH(NOLOCK) ON v.DocumentID = d.DocumentID
                    OUTER APPLY (
                        SELECT TOP 1 p.PolizaID
                        FROM accPoliza p WITH(NOLOCK)
                        WHERE p.DocumentID = v.DocumentID AND p.DeletedOn IS NULL
                        ORDER BY p.PolizaID DESC
                    ) pol
                    WHERE (@clienteId = 0 OR v.BusinessEntityID = @clienteId)
                      AND v.Deleted = 0
                      {searchFilter}
                    ORDER BY d.CreatedOn DESC, v.DocumentID DESC
                    OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY";

                // Null dates are sent as DBNull. ini and fin are always bound, even when the
                // default date filter does not use them.
                var data = await db.QueryAsync(
                    sql,
                    new { clienteId, ini = (object?)parsedIni ?? DBNull.Value, fin = (object?)parsedFin ?? DBNull.Value, search, offset, limit }
                );

                sw.Stop();
                // The rows are materialized once, so the logged count and the response body come
                // from the same list.
                var lista = data.ToList();
                _logger.LogInformation(
                    "[FacturasSDK/listar] {Ms}ms · {N} filas · cli={Cli} offset={Off} limit={Lim} search='{Search}' dateIni={Ini} dateFin={Fin}",
                    sw.ElapsedMilliseconds, lista.Count, clienteId, offset, limit, search, parsedIni, parsedFin);
                // Set before Ok so the header goes out with the body.
                Response.Headers["X-Query-Ms"] = sw.ElapsedMilliseconds.ToString();

                // COUNT(1) solo en la primera página (offset=0); las páginas siguientes
                // reutilizan en el frontend el total obtenido en la página 0.
                if (offset == 0)
                {
                    // A count failure is logged only at Debug level. The page is still returned
                    // with 200, just without X-Total-Count.
                    try
                    {
                        // Reuses dateFilter and searchFilter so the total matches the rows being
                        // paged. It has no APPLY, ORDER BY or OFFSET.
                        var countSql = @"
                            WITH FacturasFiltradas AS (
                                SELECT d.DocumentID
                                FROM docDocument d WITH(NOLOCK)
                                WHERE d.DeletedOn IS NULL
                                  AND " + dateFilter + @"
                            )
                            SELECT COUNT(1)
                            FROM FacturasFiltradas d
                            INNER JOIN vwLBSDocCustomerInvoiceList v WITH(NOLOCK) ON v.DocumentID = d.DocumentID
                            WHERE (@clienteId = 0 OR v.BusinessEntityID = @clienteId)
                              AND v.Deleted = 0
                              " + searchFilter;
                        // The COUNT result is converted to long. Offset and limit are not passed
                        // because the count SQL does not use them.
                        var totalRaw = await db.ExecuteScalarAsync<long>(countSql, new { clienteId, ini = (object?)parsedIni ?? DBNull.Value, fin = (object?)parsedFin ?? DBNull.Value, search });
                        Response.Headers["X-Total-Count"] = totalRaw.ToString();
                        // Lets browser script on another origin read both custom headers. This is
                        // set only when offset is 0.
                        Response.Headers["Access-Control-Expose-Headers"] = "X-Total-Count, X-Query-Ms";
                    }
                    catch (Exception exCount)
                    {
                        _logger.LogDebug(exCount, "[FacturasSDK/listar] count failed (no fatal)");
                    }
                }

                // The rows are Dapper dynamic objects, serialized with their SQL column aliases as
                // property names.
                return Ok(lista);
            }
            catch (Exception ex)
            {
                sw.Stop();
                // clienteId here is the resolved value, not the one the caller sent.
                _logger.LogError(ex, "[FacturasSDK/listar] FALLO en {Ms}ms · cli={Cli} search='{Search}'", sw.ElapsedMilliseconds, clienteId, search);
                // The exception text is returned in the error field, prefixed with "Error SQL
                // Listar: ".
                return StatusCode(500, new { success = false, error = "Error SQL Listar: " + ex.Message });
            }
        }

        /// <summary>
        /// Returns column metadata ordered by FieldID. HideField is cast to INT, so the Hidden
        /// value is numeric rather than a bit.
        /// </summary>
        [HttpGet("grid-columns")]
        public async Task<IActionResult> GetGridColumns()
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                // No parameters are bound. ModuleID is fixed in the SQL text.
                var cols = await db.QueryAsync(
                    @"SELECT FieldName, Caption, CAST(HideField AS INT) AS Hidden 
                      FROM engDrlGridColumnsDef WHERE ModuleID = 21 ORDER BY FieldID"
                );
                // An empty result set returns 200 with an empty array. Only an exception produces
                // the 500 response.
                return Ok(cols);
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

    }
}
