/*
 * Reads ContabilidadEmpresaService makes on the commercial database to find the accounting
 * snapshot it is linked to. Written from its callers: RfcEmpresaAsync is the owned company's RFC
 * (the query TmsConciliacionDatos uses, "" when none); SnapshotPorRfcAsync reads the mapping table
 * the caller checks for, whose columns (Rfc, Snapshot) are assumed — the caller catches a failure.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

public static class AplicativoSnapshots
{
    public static async Task<string> RfcEmpresaAsync(SqlConnection conn)
        => await conn.QueryFirstOrDefaultAsync<string>(
            @"SELECT TOP 1 UPPER(LTRIM(RTRIM(COALESCE(NULLIF(LTRIM(RTRIM(m.OfficialNumber)),''), CASE WHEN b.BusinessEntityKey LIKE '%[A-Za-z]%' THEN LTRIM(RTRIM(b.BusinessEntityKey)) END, ''))))
              FROM orgBusinessEntity b LEFT JOIN orgBusinessEntityMainInfo m ON m.BusinessEntityID = b.BusinessEntityID
              WHERE b.IsOwned = 1 ORDER BY b.BusinessEntityID") ?? "";

    public static Task<string?> SnapshotPorRfcAsync(SqlConnection conn, string rfc)
        => conn.QueryFirstOrDefaultAsync<string?>(
            "SELECT TOP 1 Snapshot FROM dbo.MapeoBcSnapshot WHERE Rfc = @rfc", new { rfc });
}
