/*
 * Reads and writes contra recibo records with Dapper over SQL Server: header rows in
 * ECP_ContraRecibos, their invoice folios in ECP_DetalleFacturas, and the matching docDocument
 * invoices. Every method opens its own connection from the current company context. Whenever a
 * folio must resolve to a single invoice, the queries take one non-cancelled document of type 5.
 * They prefer one with a SAT UUID, then the highest Total, then the highest DocumentID. Totals are
 * SubTotal plus the sum of positive tax detail amounts, falling back to TotalTax and then 0.
 * ObtenerInfoFacturaAsync checks a folio before GuardarAsync stores the folio list, and the two
 * impression methods supply header and lines for printing.
 */
using System.Text.RegularExpressions;
using Dapper;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services
{
    public class ContraReciboService : IContraReciboService
    {
        private readonly ICompanyContext _companyContext;
        /// <summary>
        /// Read from the context on every access, so each new connection targets whichever company
        /// the context holds at that moment.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString;

        public ContraReciboService(IConfiguration configuration, ICompanyContext companyContext)
        {
            _companyContext = companyContext;
        }

        /// <summary>
        /// Returns one row per contra recibo with its folio count, summed invoice totals and summed
        /// balances. Every filter is optional and is passed as a Dapper parameter.
        /// </summary>
        public async Task<IEnumerable<dynamic>> BuscarRegistrosAsync(int? clienteId, string? inicio, string? fin, string? folio)
        {
            using var db = new SqlConnection(_connectionString);
            // With no filter at all, only the 20 highest IdContraRecibo values come back. Any
            // single filter, such as clienteId = 7, removes the limit.
            string topClause = (clienteId == null && string.IsNullOrEmpty(inicio) && string.IsNullOrEmpty(fin) && string.IsNullOrEmpty(folio)) ? "TOP 20" : "";

            // Only topClause is interpolated, and it is a fixed literal. The subquery d collapses
            // repeated folio rows, so COUNT counts each folio once per contra recibo. A folio with
            // no matching document still counts but adds NULL to total and saldo. Example:
            // SubTotal 100 with tax details 16 and -4 gives 116, because the negative row is
            // ignored. With no positive detail rows the SUM is NULL, so TotalTax is used. WHERE
            // 1=1 lets each filter below start with AND.
            string sql = $@"
                SELECT {topClause} m.IdContraRecibo as id, c.OfficialName as cliente, m.FechaCR as fecha, m.Planta as planta, COUNT(d.Folio) as facturas, SUM(ROUND(CAST(doc.SubTotal + ISNULL(taxReal.SumaImpuestos, ISNULL(doc.TotalTax, 0)) AS DECIMAL(18,2)), 2)) as total, SUM(ROUND(CAST(ISNULL(doc.Balance, 0) AS DECIMAL(18,2)), 2)) as saldo
                FROM (SELECT Folio, IdContraRecibo, MIN(idFactura) as Orden FROM ECP_DetalleFacturas WITH(NOLOCK) GROUP BY Folio, IdContraRecibo) d
                INNER JOIN ECP_ContraRecibos m ON d.IdContraRecibo = m.IdContraRecibo
                INNER JOIN orgBusinessEntity c WITH(NOLOCK) ON m.BusinessEntityID = c.BusinessEntityID
                OUTER APPLY (
                    SELECT TOP 1 doc.DocumentID, doc.Total, doc.SubTotal, doc.TotalTax, doc.Balance, doc.CancelledOn 
                    FROM docDocument doc WITH(NOLOCK) 
                    LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                    WHERE doc.Folio = d.Folio 
                      AND doc.CancelledOn IS NULL 
                      AND doc.DocumentTypeID = 5
                    ORDER BY 
                        CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END DESC,
                        doc.Total DESC, 
                        doc.DocumentID DESC
                ) doc
                OUTER APPLY (
                    SELECT SUM(t.Amount) AS SumaImpuestos
                    FROM docDocumentTaxDetail t WITH(NOLOCK)
                    WHERE t.DocumentID = doc.DocumentID AND t.Amount > 0
                ) taxReal
                WHERE 1=1 ";

            if (clienteId != null) sql += " AND m.BusinessEntityID = @clienteId ";
            if (!string.IsNullOrEmpty(inicio)) sql += " AND m.FechaCR >= @inicio ";
            if (!string.IsNullOrEmpty(fin)) sql += " AND m.FechaCR <= @fin ";
            // Matches through a subquery rather than filtering d, so a contra recibo found by one
            // folio still lists and counts all its folios.
            if (!string.IsNullOrEmpty(folio)) sql += " AND m.IdContraRecibo IN (SELECT IdContraRecibo FROM ECP_DetalleFacturas WHERE Folio = @folio) ";

            // Every non-aggregated column is grouped. Newest contra recibos come first, which is
            // also what TOP 20 keeps.
            sql += " GROUP BY m.IdContraRecibo, c.OfficialName, m.FechaCR, m.Planta ORDER BY m.IdContraRecibo DESC";
            return await db.QueryAsync(sql, new { clienteId, inicio, fin, folio });
        }

        /// <summary>
        /// Returns an anonymous object whose success flag tells the caller whether the folio can be
        /// added for this client; message explains a refusal.
        /// </summary>
        public async Task<dynamic> ObtenerInfoFacturaAsync(string folio, int clienteId)
        {
            using var db = new SqlConnection(_connectionString);
            // Strips leading letters only. For example, "fa1050" becomes folioLimpio "1050" and
            // prefijo "FA", while "1050" has no prefix and stays "1050".
            string folioLimpio = System.Text.RegularExpressions.Regex.Replace(folio ?? "", @"^[A-Za-z]+", "").Trim();
            string prefijo = folio?.Length > folioLimpio.Length ? folio.Substring(0, folio.Length - folioLimpio.Length).ToUpper() : "";

            // A folio is treated as already used if either the raw or the stripped form is on any
            // contra recibo. The first matching IdContraRecibo is reported.
            var existe = await db.QueryFirstOrDefaultAsync<int?>("SELECT IdContraRecibo FROM ECP_DetalleFacturas WHERE Folio = @folio OR Folio = @folioLimpio", new { folio, folioLimpio });
            if (existe != null) return new { success = false, message = $"¡Alto! El folio {folio} ya está en el Contra Recibo #{existe}." };

            // The document may match on the raw folio, the stripped folio, or FolioPrefix joined
            // to Folio equal to the raw input, so "FA1050" finds a row stored as prefix "FA" and
            // folio "1050".
            var factura = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                SELECT TOP 1 
                    ROUND(CAST(doc.SubTotal + ISNULL(taxReal.SumaImpuestos, ISNULL(doc.TotalTax, 0)) AS DECIMAL(18,2)), 2) as TotalesTotal, 
                    sat.UUID as CFDIFolioFiscal, 
                    doc.BusinessEntityID as IdClienteFactura, 
                    ISNULL(doc.Title, '') as PlantaFactura
                FROM docDocument doc WITH(NOLOCK) 
                LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                OUTER APPLY (
                    SELECT SUM(t.Amount) AS SumaImpuestos
                    FROM docDocumentTaxDetail t WITH(NOLOCK)
                    WHERE t.DocumentID = doc.DocumentID AND t.Amount > 0
                ) taxReal
                WHERE (doc.Folio = @folio OR doc.Folio = @folioLimpio OR (ISNULL(doc.FolioPrefix,'') + doc.Folio) = @folio)
                  AND doc.CancelledOn IS NULL 
                  AND doc.DocumentTypeID = 5
                ORDER BY 
                    CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END DESC,
                    doc.Total DESC, 
                    doc.DocumentID DESC", new { folio, folioLimpio });

            if (factura == null) return new { success = false, message = "La factura no existe o está cancelada." };
            // The owner check runs only when the document has a BusinessEntityID. A document with
            // none is accepted for any client.
            if (factura.IdClienteFactura != null && (int)factura.IdClienteFactura != clienteId) return new { success = false, message = "¡ERROR! Esta factura le pertenece a OTRO CLIENTE." };

            // The decimal is parsed with the invariant culture. If the value is null or fails to
            // parse, tot ends as 0. uuidFisico is true only when a SAT UUID was joined.
            decimal tot = 0; decimal.TryParse(factura.TotalesTotal?.ToString() ?? "0", System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out tot);
            return new { success = true, totales = tot, uuidFisico = !string.IsNullOrEmpty(factura.CFDIFolioFiscal), planta = factura.PlantaFactura };
        }

        /// <summary>
        /// Returns null when the header is missing; otherwise Detalles is filled in first-inserted
        /// order.
        /// </summary>
        public async Task<MaestroContraRecibo> GetRegistroAsync(int id)
        {
            using var db = new SqlConnection(_connectionString);
            var m = await db.QueryFirstOrDefaultAsync<MaestroContraRecibo>("SELECT BusinessEntityID as IdCliente, FechaCR as Fecha, Planta FROM ECP_ContraRecibos WHERE IdContraRecibo = @id", new { id });
            if (m != null)
            {
                // CROSS APPLY drops any stored folio that no longer resolves to a non-cancelled
                // type 5 document, so Detalles can be shorter than what was saved. Rows with the
                // same folio and planta collapse to one.
                var detalles = await db.QueryAsync<DetalleFactura>(@"
                    SELECT df.Folio, df.Planta 
                    FROM (SELECT Folio, IdContraRecibo, Planta, MIN(idFactura) as Orden FROM ECP_DetalleFacturas WITH(NOLOCK) GROUP BY Folio, IdContraRecibo, Planta) df 
                    CROSS APPLY (
                        SELECT TOP 1 doc.Total, doc.CancelledOn
                        FROM docDocument doc WITH(NOLOCK) 
                        LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                        WHERE doc.Folio = df.Folio 
                          AND doc.CancelledOn IS NULL 
                          AND doc.DocumentTypeID = 5
                        ORDER BY 
                            CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END DESC,
                            doc.Total DESC, 
                            doc.DocumentID DESC
                    ) doc
                    WHERE df.IdContraRecibo = @id ORDER BY df.Orden ASC", new { id });
                m.Detalles = detalles.ToList();
            }
            return m;
        }

        public async Task<IEnumerable<ClienteBritevex>> GetClientesAsync(bool mostrarTodos)
        {
            using var db = new SqlConnection(_connectionString);
            // With mostrarTodos false, only customers that already have a contra recibo are
            // listed. DISTINCT is needed because one customer can have many. Both branches skip
            // customers with DeletedOn set.
            string sql = !mostrarTodos ? "SELECT DISTINCT c.BusinessEntityID, b.OfficialName FROM ECP_ContraRecibos cr INNER JOIN orgCustomer c WITH(NOLOCK) ON cr.BusinessEntityID = c.BusinessEntityID INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID WHERE c.DeletedOn IS NULL ORDER BY b.OfficialName" : "SELECT c.BusinessEntityID, b.OfficialName FROM orgCustomer c WITH(NOLOCK) INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID WHERE c.DeletedOn IS NULL ORDER BY b.OfficialName";
            return await db.QueryAsync<ClienteBritevex>(sql);
        }

        /// <summary>
        /// Lists the plant catalog rows tied to the given client id.
        /// </summary>
        public async Task<IEnumerable<PlantaCliente>> GetPlantasAsync(int clienteId)
        {
            using var db = new SqlConnection(_connectionString);
            return await db.QueryAsync<PlantaCliente>("SELECT IdPlanta, NombrePlanta FROM ECP_CatPlantas WHERE IdClienteLorlerel = @clienteId", new { clienteId });
        }

        /// <summary>
        /// Returns the new IdContraRecibo. Throws before touching the database when Detalles is
        /// null or empty.
        /// </summary>
        public async Task<int> GuardarAsync(MaestroContraRecibo data)
        {
            if (data.Detalles == null || !data.Detalles.Any())
                throw new Exception("No hay facturas para registrar.");

            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();

            // Each folio is checked by exact match only, before the transaction starts. The first
            // folio already stored throws with its contra recibo number, and nothing is written.
            foreach (var det in data.Detalles)
            {
                var nCR = await db.QueryFirstOrDefaultAsync<int?>("SELECT IdContraRecibo FROM ECP_DetalleFacturas WHERE Folio = @Folio", new { det.Folio });
                if (nCR != null) throw new Exception($"Folio {det.Folio} ya registrado en CR #{nCR}");
            }

            // Header and detail inserts share this transaction, and each command receives t, as
            // SqlClient requires while a local transaction is open. Any failure rolls everything
            // back and rethrows, so no header is left without its folios.
            using var t = db.BeginTransaction();
            try
            {
                // SCOPE_IDENTITY returns the identity created by this insert. That value becomes
                // @id for every detail row. Dapper fills IdCliente, Fecha and Planta from data's
                // properties.
                var id = await db.QuerySingleAsync<int>(
                    "INSERT INTO ECP_ContraRecibos (BusinessEntityID, FechaCR, Planta) VALUES (@IdCliente, @Fecha, @Planta); SELECT CAST(SCOPE_IDENTITY() as int);",
                    data, t);

                foreach (var det in data.Detalles)
                {
                    await db.ExecuteAsync(
                        "INSERT INTO ECP_DetalleFacturas (Folio, IdContraRecibo, Planta) VALUES (@Folio, @id, @Planta)",
                        new { det.Folio, id, det.Planta }, t);
                }

                t.Commit();
                return id;
            }
            catch { t.Rollback(); throw; }
        }

        /// <summary>
        /// Deletes the detail rows first and then the header, in one transaction. An unknown id
        /// deletes nothing and still commits.
        /// </summary>
        public async Task EliminarAsync(int id)
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();
            using var t = db.BeginTransaction();
            try
            {
                await db.ExecuteAsync("DELETE FROM ECP_DetalleFacturas WHERE IdContraRecibo = @id", new { id }, t);
                await db.ExecuteAsync("DELETE FROM ECP_ContraRecibos WHERE IdContraRecibo = @id", new { id }, t);
                t.Commit();
            }
            catch { t.Rollback(); throw; }
        }

        /// <summary>
        /// The inner join yields null when the id is unknown or its BusinessEntityID has no
        /// orgBusinessEntity row.
        /// </summary>
        public async Task<dynamic> GetMaestroImpresionAsync(int id)
        {
            using var db = new SqlConnection(_connectionString);
            return await db.QueryFirstOrDefaultAsync<dynamic>("SELECT c.OfficialName, m.FechaCR, m.Planta FROM ECP_ContraRecibos m INNER JOIN orgBusinessEntity c WITH(NOLOCK) ON m.BusinessEntityID = c.BusinessEntityID WHERE m.IdContraRecibo = @id", new { id });
        }

        /// <summary>
        /// Uses the same folio resolution and ordering as GetRegistroAsync. Style 103 formats the
        /// date as dd/mm/yyyy. Impuestos has no final 0 fallback and can be NULL, while Total
        /// treats missing tax as 0.
        /// </summary>
        public async Task<IEnumerable<dynamic>> GetDetallesImpresionAsync(int id)
        {
            using var db = new SqlConnection(_connectionString);
            return await db.QueryAsync<dynamic>(@"
                SELECT 
                    df.Folio AS FolioFactura, 
                    CONVERT(VARCHAR, doc.DateDocument, 103) AS FechaFactura, 
                    doc.SubTotal AS Subtotal, 
                    ISNULL(taxReal.SumaImpuestos, doc.TotalTax) AS Impuestos, 
                    ROUND(CAST(doc.SubTotal + ISNULL(taxReal.SumaImpuestos, ISNULL(doc.TotalTax, 0)) AS DECIMAL(18,2)), 2) AS Total, 
                    df.Planta AS Planta, 
                    doc.Title AS TituloFactura 
                FROM (SELECT Folio, IdContraRecibo, Planta, MIN(idFactura) as Orden FROM ECP_DetalleFacturas WITH(NOLOCK) GROUP BY Folio, IdContraRecibo, Planta) df 
                CROSS APPLY (
                    SELECT TOP 1 doc.DocumentID, doc.DateDocument, doc.Total, doc.SubTotal, doc.TotalTax, doc.Title
                    FROM docDocument doc WITH(NOLOCK) 
                    LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                    WHERE doc.Folio = df.Folio 
                      AND doc.CancelledOn IS NULL 
                      AND doc.DocumentTypeID = 5
                    ORDER BY 
                        CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END DESC,
                        doc.Total DESC, 
                        doc.DocumentID DESC
                ) doc
                OUTER APPLY (
                    SELECT SUM(t.Amount) AS SumaImpuestos
                    FROM docDocumentTaxDetail t WITH(NOLOCK)
                    WHERE t.DocumentID = doc.DocumentID AND t.Amount > 0
                ) taxReal
                WHERE df.IdContraRecibo = @id ORDER BY df.Orden ASC", new { id });
        }

        /// <summary>
        /// Lists payments applied to every non-cancelled document with this folio, of any type.
        /// Cancelled financial operations are excluded. UUID is NULL when the status view has no
        /// row, and a NULL prefix or number becomes empty text.
        /// </summary>
        public async Task<IEnumerable<dynamic>> GetPagosFacturaAsync(string folio)
        {
            using var db = new SqlConnection(_connectionString);
            string sql = @"SELECT fo.DateOperation AS Fecha, ISNULL(fo.FolioPrefix, '') + ISNULL(fo.DocumentNumber, '') AS FolioInterno, vws.CFDIFolioFiscal AS UUID, dp.Amount AS MontoAbonado FROM docDocument doc WITH(NOLOCK) INNER JOIN docDocumentPayment dp WITH(NOLOCK) ON doc.DocumentID = dp.DocumentID INNER JOIN docFinancialOperation fo WITH(NOLOCK) ON dp.FinancialOperationID = fo.FinancialOperationID LEFT JOIN vwLBSDocumentCFDFinancialOperationStatus vws WITH(NOLOCK) ON fo.FinancialOperationID = vws.FinancialOperationID WHERE doc.Folio = @folio AND doc.CancelledOn IS NULL AND fo.CancelledOn IS NULL";
            return await db.QueryAsync<dynamic>(sql, new { folio });
        }

        /// <summary>
        /// The LEFT JOIN with d.Folio IS NULL keeps only invoices whose folio is on no contra
        /// recibo. Dates are compared on the date part, so fin includes that whole day. Documents
        /// with a zero or NULL Total are excluded.
        /// </summary>
        public async Task<IEnumerable<dynamic>> GetFacturasPendientesAsync(int clienteId, string inicio, string fin)
        {
            using var db = new SqlConnection(_connectionString);
            var sql = @"SELECT doc.Folio AS folio, c.OfficialName AS cliente, CONVERT(VARCHAR, doc.DateDocument, 103) AS fechaFactura, ISNULL(doc.Title, '') AS planta, ROUND(CAST(ISNULL(doc.Total, 0) AS DECIMAL(18,2)), 2) AS total, ROUND(CAST(ISNULL(doc.Balance, 0) AS DECIMAL(18,2)), 2) AS saldo FROM docDocument doc WITH(NOLOCK) INNER JOIN orgBusinessEntity c WITH(NOLOCK) ON doc.BusinessEntityID = c.BusinessEntityID LEFT JOIN ECP_DetalleFacturas d WITH(NOLOCK) ON doc.Folio = d.Folio WHERE doc.BusinessEntityID = @clienteId AND CAST(doc.DateDocument AS DATE) >= @inicio AND CAST(doc.DateDocument AS DATE) <= @fin AND doc.CancelledOn IS NULL AND doc.DocumentTypeID = 5 AND d.Folio IS NULL AND ISNULL(doc.Total, 0) > 0 ORDER BY doc.DateDocument ASC";
            return await db.QueryAsync<dynamic>(sql, new { clienteId, inicio, fin });
        }

        /// <summary>
        /// Ranks sales in the server's current calendar month across all non-cancelled documents,
        /// without a type filter. Grouping by OfficialName merges entities that share a name.
        /// </summary>
        public async Task<IEnumerable<dynamic>> GetTopClientesAsync()
        {
            using var db = new SqlConnection(_connectionString);
            var sql = @"
                SELECT TOP 5
                    c.OfficialName AS cliente,
                    SUM(ROUND(CAST(ISNULL(doc.Total, 0) AS DECIMAL(18,2)), 2)) AS totalVendido
                FROM docDocument doc WITH(NOLOCK)
                INNER JOIN orgBusinessEntity c WITH(NOLOCK) ON doc.BusinessEntityID = c.BusinessEntityID
                WHERE doc.CancelledOn IS NULL
                  AND MONTH(doc.DateDocument) = MONTH(GETDATE())
                  AND YEAR(doc.DateDocument) = YEAR(GETDATE())
                GROUP BY c.OfficialName
                ORDER BY totalVendido DESC";
            return await db.QueryAsync<dynamic>(sql);
        }
    }
}
