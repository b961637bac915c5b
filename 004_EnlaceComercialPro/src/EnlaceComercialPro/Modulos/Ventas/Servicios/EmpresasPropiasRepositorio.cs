/*
 * Reads of the own companies for EmpresasPropiasServicio, over the ERP's business-entity view and
 * tables that the older CatalogosController reads for the same list (vwLBSBusinessEntityList,
 * orgBusinessEntity). The RFC is the one the list shows: OfficialNumber, else BusinessEntityKey.
 */
using System.Collections.Generic;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

public static class EmpresasPropiasRepositorio
{
    public static async Task<IEnumerable<dynamic>> ListarAsync(string cs)
    {
        using var db = new SqlConnection(cs);
        return await db.QueryAsync(@"SELECT e.*,
    ISNULL(NULLIF(e.OfficialNumber, ''), ISNULL(NULLIF(e.BusinessEntityKey, ''), '0000000000000')) AS OfficialNumber
FROM vwLBSBusinessEntityList e WITH(NOLOCK)
WHERE e.Deleted = 0
ORDER BY e.BusinessEntityID ASC");
    }

    public static async Task<bool> ExisteActivoAsync(string cs, long id)
    {
        using var db = new SqlConnection(cs);
        return await db.ExecuteScalarAsync<int>(@"SELECT COUNT(1)
FROM vwLBSBusinessEntityList e WITH(NOLOCK)
WHERE e.BusinessEntityID = @id AND e.Deleted = 0", new { id }) > 0;
    }

    /// <summary>Another live entity (not <paramref name="id"/>) whose RFC is <paramref name="rfc"/>, or null.</summary>
    public static async Task<(long Id, string Nombre)?> BuscarRfcDuplicadoAsync(string cs, long id, string rfc)
    {
        using var db = new SqlConnection(cs);
        var r = await db.QueryFirstOrDefaultAsync<(long Id, string Nombre)>(@"SELECT TOP 1
    CAST(e.BusinessEntityID AS bigint) AS Id, ISNULL(b.OfficialName, '') AS Nombre
FROM vwLBSBusinessEntityList e WITH(NOLOCK)
LEFT JOIN orgBusinessEntity b WITH(NOLOCK) ON b.BusinessEntityID = e.BusinessEntityID
WHERE e.Deleted = 0 AND e.BusinessEntityID <> @id
  AND UPPER(REPLACE(ISNULL(NULLIF(e.OfficialNumber, ''), e.BusinessEntityKey), ' ', '')) = @rfc", new { id, rfc });
        return r.Id > 0 ? r : null;
    }
}
