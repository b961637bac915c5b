/*
 * Two read-only lookups on the ERP database, each opening its own connection from the given string
 * and running one parameterized Dapper query. One maps an adjustment document to the branch of the
 * warehouse where it was counted; the other returns a user's assigned branch IDs.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using System.Collections.Generic;
using System.Data.Common;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

/// <summary>
/// Acceso a datos de "Almacenes" (tabla Prosoft.dbo.Warehouses, no Sucursales).
/// </summary>
public static class AlmacenDatos
{
    /// <summary>
    /// Resuelve la sucursal del almacén en el que se tomó físicamente un documento de ajuste
    /// (Prosoft.dbo.Documents.Warehouse2ID).
    /// </summary>
    public static async Task<int?> SucursalDeTomaFisicaAsync(string cs, int documentId)
    {
        // Se lee el almacén captado en el documento, no Branches.WarehouseID.
        using var cn = new Microsoft.Data.SqlClient.SqlConnection(cs);
        await cn.OpenAsync();
        // Null comes back when the document is missing, its trimmed serial code starts with
        // neither AJ nor AE, it has no positive Warehouse2ID or BranchID, or its warehouse joins
        // to no branch; ORDER BY makes TOP 1 pick the lowest BranchID.
        const string sql = @"
;WITH docAlm AS (
        SELECT TOP 1 NULLIF(COALESCE(NULLIF(d.Warehouse2ID,0), d.Warehouse1ID),0) AS wid
        FROM Prosoft.dbo.Documents d WITH(NOLOCK)
        WHERE d.ID = @documentId
          AND d.Warehouse2ID > 0
          AND d.BranchID IS NOT NULL
          AND (LTRIM(RTRIM(ISNULL(d.SerialCode,''))) LIKE 'AJ%'
               OR LTRIM(RTRIM(ISNULL(d.SerialCode,''))) LIKE 'AE%')
)
SELECT TOP 1 b.BranchID
FROM docAlm da
JOIN Prosoft.dbo.Warehouses w WITH(NOLOCK) ON w.ID = da.wid
JOIN Prosoft.dbo.Branches b WITH(NOLOCK) ON b.BranchID = w.BranchID
ORDER BY b.BranchID";
        return await cn.QueryFirstOrDefaultAsync<int?>(sql, new { documentId });
    }

    /// <summary>
    /// IDs de sucursal asignados a un usuario (Prosoft_ux.AspNetUserBranches).
    /// Se devuelve el conjunto tal cual.
    /// </summary>
    public static async Task<IEnumerable<int>> SucursalesDeUsuarioAsync(string cs, int idUsuario)
    {
        using var cn = new Microsoft.Data.SqlClient.SqlConnection(cs);
        await cn.OpenAsync();
        const string sql = @"SELECT SucursalID FROM Prosoft_ux.dbo.AspNetUserBranches WHERE UserID = @uid";
        // Rows come back as stored, duplicates included; an unknown user gives an empty sequence,
        // not null.
        return await cn.QueryAsync<int>(sql, new { uid = idUsuario });
    }
}
