/*
 * Queries the company's own issuing legal entities. Each method opens and disposes its own
 * SqlConnection from the connection string, and all three limit rows to Ruta 'MTR' with Tipo other
 * than 2.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.Data.SqlClient;
using Dapper;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

/// <summary>
/// Consola SDK de Empresas Propias. Consulta
/// directa <c>IdEmpresa, RazonSocial, RFC, Tipo</c> filtrada <c>Ruta='MTR' AND Tipo!=2</c>,
/// <c>ORDER BY NombreComercial</c>.
/// </summary>
public static class EmpresasPropiasDatos
{
    // Filtro de bajas: ISNULL(DeletedOn,'1900-01-01') = '1900-01-01'.
    private const string FILTRO_INICIAL_DELETED = "ISNULL(b.DeletedOn, '1900-01-01') = '1900-01-01'";

    /// <summary>
    /// Returns only live rows, ordered by NombreComercial even though that column is not selected.
    /// </summary>
    public static async Task<IEnumerable<dynamic>> ListarAsync(string cs)
    {
        using var db = new SqlConnection(cs);
        return await db.QueryAsync(@"
SELECT b.IdEmpresa, b.RazonSocial, b.RFC, b.Tipo
FROM " + T.EmpresasEmisoras + @" b WITH (NOLOCK)
WHERE " + FILTRO_INICIAL_DELETED + @" AND b.Ruta='MTR' AND b.Tipo!=2
ORDER BY b.NombreComercial");
    }

    public static async Task<bool> EsPropiaEditableAsync(string cs, long id)
    {
        using var db = new SqlConnection(cs);
        int n = await db.ExecuteScalarAsync<int>(@"
SELECT COUNT(1) FROM " + T.EmpresasEmisoras + @" a WITH (NOLOCK)
WHERE a.IdEmpresa = @id AND a.Ruta='MTR' AND a.Tipo!=2", new { id });
        // Any matching row yields true. Unlike the other two queries, this count applies no
        // DeletedOn filter.
        return n > 0;
    }

    public static async Task<(long Id, string RS)?> OtraConRfcAsync(string cs, long id, string rfcNorm)
    {
        using var db = new SqlConnection(cs);
        var r = await db.QueryFirstOrDefaultAsync<(long Id, string RS)>(@"
SELECT TOP 1 IdEmpresa AS Id, RazonSocial AS RS
FROM " + T.EmpresasEmisoras + @" b WITH (NOLOCK)
WHERE " + FILTRO_INICIAL_DELETED + @"
  AND b.Ruta='MTR' AND b.Tipo!=2 AND b.IdEmpresa!=@id AND b.RFC=@rfcNorm",
            new { id, rfcNorm });
        // When no row matches, QueryFirstOrDefaultAsync returns the default tuple (0, null), so an
        // Id check separates "found" from "none". Excluding @id lets an entity keep its own RFC
        // when edited. RFC is compared by plain equality, so callers must pass the already
        // normalized value.
        return r.Id > 0 ? r : null;
    }
}
