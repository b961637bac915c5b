/*
 * Reads a company's stored electronic tax invoices through Dapper. A server-level connection
 * string from ConexionAdd is passed as csAdd to every other method, and the database name is put
 * into each query with a three-part name. EmpresasDelRfcAsync, DbMetaDelRfcAsync and
 * DbContentDelRfcAsync decide which companies and databases belong to an RFC. ComprobantesAsync
 * lists invoices, and ConceptosAsync, ImpuestosAsync and XmlContentAsync read the details of one
 * DocumentId. EstadisticasAsync, KpisComprasAsync and ComprasPorProveedorAsync build aggregates.
 * Each method opens and disposes its own connection, so no state is shared between calls.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Contabilidad.Datos;

/// <summary>
/// Acceso a datos del Add asociados al Explorador de CFDI: empresas propias, comprobantes,
/// conceptos, impuestos, estadísticas y XML completo por DocumentId.
/// </summary>
public static class AddExploradorDatos
{
    public static string ConexionAdd(string csComercial)
    {
        // Both the "Initial Catalog" and "Database" keywords are removed, so the connection opens
        // on the login's default database. Later queries reach a company's database through
        // [db].dbo.Table names, not through the connection's catalog.
        var sb = new SqlConnectionStringBuilder(csComercial);
        sb.Remove("Initial Catalog");
        sb.Remove("Database");
        return sb.ConnectionString;
    }

    public static async Task<string> RfcPropioAsync(string csComercial)
    {
        // Dapper opens the closed connection for the call and closes it afterwards. The using
        // statement disposes it when the method returns.
        using var cn = new SqlConnection(csComercial);
        return await cn.RfcPropioAsync();
    }

    public static async Task<IEnumerable<dynamic>> EmpresasDelRfcAsync(string csAdd, string miRfc)
    {
        using var cn = new SqlConnection(csAdd);
        // A company is returned only when it has an 'rfc' row in CompanyData and at least one
        // Documents row where the RFC is issuer or receiver. It also needs an authorization or a
        // subscription with Status 1 whose dates include today, and a null end date counts as
        // open-ended. The authorization test applies only when dbo.Authorizations exists;
        // otherwise the subscription test decides alone. A LegalName that is empty or only spaces
        // becomes '' after LTRIM and then NULL, so the name falls back to DatabaseName.
        const string sql = """
            SELECT
                CONVERT(VARCHAR(36), e.DisplayId)                                                AS DisplayId,
                e.DatabaseName                                                                   AS DatabaseName,
                ISNULL(NULLIF(LTRIM(e.LegalName), ''), e.DatabaseName)                           AS Nombre,
                c.[Value]                                                                        AS Rfc
            FROM      Companies  e
            INNER JOIN CompanyData c ON c.IdCompany = e.Id AND c.[Key] = 'rfc'
            WHERE EXISTS (SELECT 1 FROM Documents d WHERE d.DatabaseName = e.DatabaseName AND (d.Emisor = @miRfc OR d.Receptor = @miRfc))
              AND (
                    (OBJECT_ID('dbo.Authorizations') IS NOT NULL
                     AND EXISTS (SELECT 1 FROM dbo.Authorizations a WHERE a.Rfc=e.RFC AND a.EffectiveDate<=CONVERT(date,GETDATE()) AND (a.ExpirationDate IS NULL OR a.ExpirationDate>=CONVERT(date,GETDATE())) AND a.Status=1))
                    OR EXISTS (
                        SELECT 1
                        FROM   Subscriptions s
                        WHERE  s.Rfc    = e.RFC
                          AND  s.Status = 1
                          AND  s.StartDate <= CONVERT(date, GETDATE())
                          AND  (s.EndDate IS NULL OR s.EndDate >= CONVERT(date, GETDATE()))
                    )
                  )
            ORDER BY Nombre
            """;
        return await cn.QueryAsync<dynamic>(sql, new { miRfc });
    }

    public static async Task<bool> DbMetaDelRfcAsync(string csAdd, string dbMeta, string miRfc)
    {
        using var cn = new SqlConnection(csAdd);
        var sql = $"""
            SELECT COUNT(1)
            FROM [{EscaparBd(dbMeta)}].dbo.CompanyData cd
            INNER JOIN [{EscaparBd(dbMeta)}].dbo.Companies c ON c.Id = cd.IdCompany
            WHERE cd.[Key] = 'rfc' AND cd.[Value] = @miRfc AND c.IsArchived = 0
            """;
        // COUNT(1) always yields one row, so the result is true exactly when at least one row
        // matches.
        return await cn.ExecuteScalarAsync<int>(sql, new { dbMeta, miRfc }) > 0;
    }

    public static async Task<bool> DbContentDelRfcAsync(string csAdd, string dbContent, string miRfc)
    {
        using var cn = new SqlConnection(csAdd);
        var sql = $"SELECT COUNT(1) FROM [{EscaparBd(dbContent)}].dbo.Documents WHERE (Emisor = @miRfc OR Receptor = @miRfc)";
        // The result is true when any Documents row has the RFC as Emisor or Receptor, and false
        // when the count is zero.
        return await cn.ExecuteScalarAsync<int>(sql, new { dbContent, miRfc }) > 0;
    }

    public static async Task<(int Total, IEnumerable<dynamic> Filas)> ComprobantesAsync(
        string csAdd, string dbMeta, AddFiltroComprobantes f, int pagina, int porPagina)
    {
        using var cn = new SqlConnection(csAdd);

        // WHERE 1=1 lets every optional filter below be appended as " AND ..." without tracking
        // whether it is the first condition.
        var where = "WHERE 1=1";
        var p = new DynamicParameters();

        if (!string.IsNullOrWhiteSpace(f.Tipo)) { where += " AND d.Type = @tipo"; p.Add("tipo", f.Tipo); }
        // Text filters are substring matches: "ABC" is bound as "%ABC%", so any value containing
        // ABC matches. Blank or whitespace-only filters add no condition.
        if (!string.IsNullOrWhiteSpace(f.RfcEmisor)) { where += " AND d.Emisor   LIKE @rfcEmisor";   p.Add("rfcEmisor",   "%" + f.RfcEmisor + "%"); }
        if (!string.IsNullOrWhiteSpace(f.RfcReceptor)) { where += " AND d.Receptor LIKE @rfcReceptor"; p.Add("rfcReceptor", "%" + f.RfcReceptor + "%"); }
        if (!string.IsNullOrWhiteSpace(f.Folio)) { where += " AND d.Folio  LIKE @folio"; p.Add("folio",   "%" + f.Folio + "%"); }
        if (!string.IsNullOrWhiteSpace(f.Uuid)) { where += " AND d.Uuid   LIKE @uuid"; p.Add("uuid",    "%" + f.Uuid + "%"); }
        if (f.FechaDesde.HasValue) { where += " AND c.IssueDate >= @desde"; p.Add("desde",     f.FechaDesde.Value); }
        // The upper date bound is exclusive and shifted one day ahead. A FechaHasta of the 15th
        // becomes IssueDate < the 16th at midnight, so invoices issued at any time on the 15th are
        // still included.
        if (f.FechaHasta.HasValue) { where += " AND c.IssueDate <  @hasta"; p.Add("hasta", f.FechaHasta.Value.AddDays(1)); }

        // Any Direccion other than these two values leaves the direction unfiltered.
        if (f.Direccion is "RECIBIDOS" or "EMITIDOS")
        {
            var taxAuth = await cn.QueryFirstOrDefaultAsync<string>($"SELECT NULLIF(TaxAuthority,'') FROM [{EscaparBd(dbMeta)}].dbo.Configurations", new { dbMeta });
            // When the configuration yields no value or a blank one, the direction filter is
            // skipped silently and every direction is listed.
            if (!string.IsNullOrWhiteSpace(taxAuth))
            {
                var campo = f.Direccion == "RECIBIDOS"
                    ? $" AND d.Emisor IN (SELECT RFC FROM [{EscaparBd(dbMeta)}].dbo.Documents WHERE DatabaseName=@taxAuth AND DefinitiveDate IS NOT NULL)"
                    : $" AND d.Receptor IN (SELECT RFC FROM [{EscaparBd(dbMeta)}].dbo.Documents WHERE DatabaseName=@taxAuth AND DefinitiveDate IS NOT NULL)";
                where += campo;
                p.Add("taxAuth", taxAuth);
            }
        }
        // This is the same condition that produces the EsEfos column, so this filter keeps exactly
        // the rows flagged EsEfos = 1.
        if (f.SoloEfos) where += " AND (d.Status = 4 OR d.StatusSat = N'Cancelado')";

        // Pages start at 1: page 3 with 50 per page gives offset 100, which returns rows 101–150.
        // SQL Server rejects a negative OFFSET, so a pagina below 1 makes the query fail.
        var offset = (pagina - 1) * porPagina;
        p.Add("offset", offset);
        p.Add("porPagina", porPagina);

        // The count uses the same WHERE text and parameters as the page query, so Total is the
        // number of matching rows across all pages, not only the rows returned.
        var countSql = $"SELECT COUNT(1) FROM [{EscaparBd(dbMeta)}].dbo.DocumentsMetaData c INNER JOIN Documents d ON d.Id = c.IdDocument {where}";
        var total = await cn.QuerySingleAsync<int>(countSql, p);

        // Issuer and receiver names are found by matching the RFC column. When that column is
        // blank, the match uses the first 13 characters of LegalName, trimmed and uppercased. Both
        // joins are LEFT JOINs, so an invoice with no matching company still appears with a NULL
        // name.
        var filasSql = $"""
            SELECT
                CONVERT(VARCHAR(36), d.DisplayId)                                                      AS DocumentId,
                d.Uuid, d.Emisor, d.Receptor, d.Type, d.Serie, d.Folio, d.Status,
                ISNULL(d.StatusSat, N'Activo')                                                         AS StatusSat,
                CASE WHEN d.Status = 4 OR d.StatusSat = N'Cancelado' THEN 1 ELSE 0 END               AS EsEfos,
                c.IssueDate, d.TotalAmount, d.SubTotalAmount, d.TaxesAmount,
                emp.LegalName AS NombreEmisor, rec.LegalName AS NombreReceptor
            FROM [{EscaparBd(dbMeta)}].dbo.DocumentsMetaData c
            INNER JOIN Documents d ON d.Id = c.IdDocument
            LEFT JOIN  [{EscaparBd(dbMeta)}].dbo.Companies emp ON ISNULL(NULLIF(LTRIM(emp.RFC),''), UPPER(LTRIM(RTRIM(SUBSTRING(emp.LegalName,1,13))))) = d.Emisor   AND emp.IsArchived = 0
            LEFT JOIN  Companies rec ON ISNULL(NULLIF(LTRIM(rec.RFC),''), UPPER(LTRIM(RTRIM(SUBSTRING(rec.LegalName,1,13))))) = d.Receptor AND rec.IsArchived = 0
            {where}
            ORDER BY c.IssueDate DESC
            OFFSET @offset ROWS FETCH NEXT @porPagina ROWS ONLY
            """;

        var filas = await cn.QueryAsync<dynamic>(filasSql, p);
        return (total, filas);
    }

    public static async Task<IEnumerable<dynamic>> ConceptosAsync(string csAdd, string dbMeta, string guidDocument)
    {
        using var cn = new SqlConnection(csAdd);
        // A NULL ClaveProdServ is shown as '—'. An unknown guid returns an empty sequence.
        var sql = $"""
            SELECT ISNULL(ClaveProdServ,'—') AS ClaveProdServ, Description, Quantity, UnitPrice, Amount
            FROM   [{EscaparBd(dbMeta)}].dbo.DocumentsEntries
            WHERE  DocumentId = @guid
            ORDER BY OrderIndex
            """;
        return await cn.QueryAsync<dynamic>(sql, new { guid = guidDocument });
    }

    public static async Task<(IEnumerable<dynamic> Retenciones, IEnumerable<dynamic> Traslados)> ImpuestosAsync(
        string csAdd, string dbMeta, string guidDocument)
    {
        using var cn = new SqlConnection(csAdd);

        // Both queries run one after the other on the same connection. They read withheld taxes
        // and transferred taxes, each in OrderIndex order.
        var retenciones = await cn.QueryAsync<dynamic>(
            $"SELECT Name, Rate, Amount FROM [{EscaparBd(dbMeta)}].dbo.DocumentsRetentions WHERE DocumentId = @guid ORDER BY OrderIndex",
            new { guid = guidDocument });

        var traslados = await cn.QueryAsync<dynamic>(
            $"SELECT Name, Rate, Amount FROM [{EscaparBd(dbMeta)}].dbo.DocumentsTranslations WHERE DocumentId = @guid ORDER BY OrderIndex",
            new { guid = guidDocument });

        return (retenciones, traslados);
    }

    public static async Task<(IEnumerable<dynamic> PorTipo, dynamic? EstadoCuenta, IEnumerable<dynamic> PorMes)> EstadisticasAsync(
        string csAdd, string dbMeta)
    {
        using var cn = new SqlConnection(csAdd);

        // Numeric types 1–6 are turned into labels, and any other type is shown as its number.
        // Type 2 totals are negated, so three type-2 invoices worth 500 together give MontoTotal
        // -500.
        var porTipo = await cn.QueryAsync<dynamic>($"""
            SELECT CASE d.Type
                       WHEN 1 THEN 'Ingreso'
                       WHEN 2 THEN 'Egreso'
                       WHEN 3 THEN 'Traslado'
                       WHEN 4 THEN 'Nómina'
                       WHEN 5 THEN 'Retenciones'
                       WHEN 6 THEN 'Gastos'
                       ELSE CAST(d.Type AS VARCHAR)
                   END AS Tipo,
                   COUNT(1) AS Cantidad,
                   SUM(d.TotalAmount) * CASE d.Type WHEN 2 THEN -1 ELSE 1 END AS MontoTotal
            FROM   [{EscaparBd(dbMeta)}].dbo.DocumentsMetaData c
            INNER JOIN Documents d ON d.Id = c.IdDocument
            GROUP BY d.Type ORDER BY d.Type
            """);

        // Only headers of types 1, 2 and 4 are counted. Pending means IsCompleteApplication = 0,
        // and overdue also needs an ExpirationDate before today. With no rows, the aggregate still
        // returns one row whose sums are NULL.
        var estadoCuenta = await cn.QueryFirstOrDefaultAsync<dynamic>($"""
            SELECT
                SUM(CASE WHEN reh.IsCompleteApplication = 0     THEN reh.Total ELSE 0 END) AS PendienteTotal,
                SUM(CASE WHEN reh.IsCompleteApplication = 0     THEN 1         ELSE 0 END) AS PendienteCant,
                SUM(CASE WHEN reh.IsCompleteApplication = 0 AND reh.ExpirationDate < CONVERT(date, GETDATE())
                         THEN reh.Total ELSE 0 END)                                        AS VencidoTotal,
                SUM(CASE WHEN reh.IsCompleteApplication = 0 AND reh.ExpirationDate < CONVERT(date, GETDATE())
                         THEN 1 ELSE 0 END)                                               AS VencidoCant
            FROM [{EscaparBd(dbMeta)}].dbo.RestrictedElectronicDocumentsHeaders reh
            INNER JOIN Documents d ON d.Id = reh.IdDocument
            WHERE d.Type IN (1, 2, 4)
            """);

        // The window covers the 12 months before now and only types 1 and 2. Grouping includes
        // d.Type, so a month can produce two rows: one positive for type 1 and one negated for
        // type 2. Callers must add both rows to get the month's net amount.
        var porMes = await cn.QueryAsync<dynamic>($"""
            SELECT YEAR(c.IssueDate) AS Anio, MONTH(c.IssueDate) AS Mes,
                   COUNT(1) AS Cantidad,
                   SUM(d.TotalAmount) * CASE d.Type WHEN 2 THEN -1 ELSE 1 END AS MontoTotal
            FROM   [{EscaparBd(dbMeta)}].dbo.DocumentsMetaData c
            INNER JOIN Documents d ON d.Id = c.IdDocument
            WHERE  c.IssueDate >= DATEADD(month, -12, GETDATE()) AND d.Type IN (1, 2)
            GROUP BY YEAR(c.IssueDate), MONTH(c.IssueDate), d.Type
            ORDER BY Anio, Mes
            """);

        return (porTipo, estadoCuenta, porMes);
    }

    /// <summary>XML completo leído desde Content por DocumentId.</summary>
    public static async Task<byte[]?> XmlContentAsync(string csAdd, string dbContent, string guidDocument)
    {
        using var cn = new SqlConnection(csAdd);
        // Returns null when no Documents row has this DocumentId.
        return await cn.QueryFirstOrDefaultAsync<byte[]>(
            $"SELECT Content FROM [{EscaparBd(dbContent)}].dbo.Documents WHERE DocumentId = @guid",
            new { guid = guidDocument });
    }

    /// <summary>Devuelve la BD Meta de la empresa que tenga el RFC solicitado.</summary>
    public static async Task<string?> DbMetaDeEmpresaAsync(string csAdd, string rfc)
    {
        // The lookup is done by the DbMetaDeRfcAsync extension on a connection built from csAdd.
        using var cn = new SqlConnection(csAdd);
        return await cn.DbMetaDeRfcAsync(rfc);
    }

    public static async Task<dynamic?> KpisComprasAsync(string csAdd, string dbMeta, string rfc, int mes, int anio)
    {
        using var cn = new SqlConnection(csAdd);
        // Only invoices of type 1 where the RFC is the receiver are counted, with mes from 1 to 12
        // and anio matching IssueDate. Without GROUP BY the query always returns one row, so no
        // matches give TotalCFDI 0 and NULL sums. LCOBloqueados counts joined rows whose
        // StatusLcoId is 2.
        var sql = $"""
            SELECT
                COUNT(*)                                                        AS TotalCFDI,
                SUM(TotalAmount)                                                AS MontoTotal,
                SUM(SubTotalAmount)                                             AS SubtotalTotal,
                SUM(TaxesAmount)                                                AS ImpuestosTotal,
                COUNT(DISTINCT d.Emisor)                                        AS Proveedores,
                SUM(CASE WHEN d.Status = 4 OR d.StatusSat = N'Cancelado' THEN 1 ELSE 0 END) AS Cancelados,
                SUM(CASE WHEN sat.StatusLcoId = 2 THEN 1 ELSE 0 END)           AS LCOBloqueados
            FROM [{EscaparBd(dbMeta)}].dbo.DocumentsMetaData c
            INNER JOIN Documents d ON d.Id = c.IdDocument
            LEFT  JOIN SatStatus sat ON sat.DocumentId = c.IdDocument
            WHERE d.Receptor = @rfc
              AND MONTH(c.IssueDate) = @mes AND YEAR(c.IssueDate) = @anio
              AND d.Type = 1
            """;
        return await cn.QueryFirstOrDefaultAsync<dynamic>(sql, new { rfc, mes, anio });
    }

    public static async Task<IEnumerable<dynamic>> ComprasPorProveedorAsync(
        string csAdd, string dbMeta, string rfc, int mes, int anio)
    {
        using var cn = new SqlConnection(csAdd);
        // Rows are grouped per issuer, so each row is one supplier for the month. The window
        // SUM(SUM(TotalAmount)) OVER () is the grand total of all groups. PorcGasto is that
        // supplier's share rounded to one decimal: with suppliers of 300 and 100 it gives 75.0 and
        // 25.0. A grand total of zero gives 0 and avoids division by zero. AVG casts to FLOAT so
        // the average keeps its fraction.
        var sql = $"""
            SELECT
                d.Emisor                                                                                                AS RFC,
                emp.LegalName                                                                                           AS Nombre,
                COUNT(*)                                                                                                AS Facturas,
                SUM(TotalAmount)                                                                                        AS MontoTotal,
                SUM(SubTotalAmount)                                                                                     AS SubtotalTotal,
                SUM(TaxesAmount)                                                                                        AS ImpuestosTotal,
                AVG(CAST(TotalAmount AS FLOAT))                                                                         AS MontoPromedio,
                ROUND(
                    CASE WHEN SUM(SUM(TotalAmount)) OVER () = 0 THEN 0
                         ELSE CAST(SUM(TotalAmount) AS FLOAT) * 100.0 / SUM(SUM(TotalAmount)) OVER ()
                    END, 1)                                                                                             AS PorcGasto,
                SUM(CASE WHEN d.Status = 4 OR d.StatusSat = N'Cancelado' THEN 1 ELSE 0 END)                            AS Cancelados,
                SUM(CASE WHEN sat.StatusLcoId = 2 THEN 1 ELSE 0 END)                                                   AS LCOBloqueados
            FROM [{EscaparBd(dbMeta)}].dbo.DocumentsMetaData c
            INNER JOIN Documents d ON d.Id = c.IdDocument
            LEFT JOIN  Companies  emp ON ISNULL(NULLIF(LTRIM(emp.RFC),''), UPPER(LTRIM(RTRIM(SUBSTRING(emp.LegalName,1,13))))) = d.Emisor AND emp.IsArchived = 0
            LEFT JOIN  SatStatus  sat ON sat.DocumentId = c.IdDocument
            WHERE d.Receptor = @rfc AND MONTH(c.IssueDate) = @mes AND YEAR(c.IssueDate) = @anio AND d.Type = 1
            GROUP BY d.Emisor, emp.LegalName
            ORDER BY MontoTotal DESC
            """;
        return await cn.QueryAsync<dynamic>(sql, new { rfc, mes, anio });
    }

    /// <summary>
    /// Doubles every ']' so the name stays inside its [ ] brackets, turning "a]b" into "a]]b". A
    /// null name becomes an empty string.
    /// </summary>
    private static string EscaparBd(string? nombre) => nombre?.Replace("]", "]]") ?? string.Empty;
}
