/*
 * Static read-only queries against the administrative database, each running one SQL statement
 * through Dapper on a connection the caller supplies. Batch lookups take a list of ids and return
 * dictionaries keyed by that id, so callers can join the results to their own rows. The string
 * overload of NombreClienteAsync is the only method that creates its own connection.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Datos;

/// <summary>
/// Consultas de Comercial (base administrativa "enlace", SQL directo).
/// Lectura pura.
/// </summary>
public static class ComercialCrmDatos
{
    /// <summary>
    /// Returns the natural person's name unless it is null or empty, otherwise the company's legal
    /// name; gives null when no client row matches.
    /// </summary>
    public static Task<string?> NombreClienteAsync(IDbConnection db, long businessEntityId) =>
        db.QueryFirstOrDefaultAsync<string>(@"
SELECT ISNULL(NULLIF(pf.Nombre,N''), pm.RazonSocial)
FROM dbo.Clientes c
LEFT JOIN dbo.PersonasFisicas pf ON pf.ClaveCliente = c.ClaveCliente
LEFT JOIN dbo.PersonasMorales pm ON pm.ClaveCliente = c.ClaveCliente
WHERE c.ClaveCliente = @be;",
            new { be = businessEntityId });

    public static async Task<string?> NombreClienteAsync(string conexion, long businessEntityId)
    {
        // The connection is disposed when the method returns, after the awaited query has finished
        // with it.
        using var conn = new Microsoft.Data.SqlClient.SqlConnection(conexion);
        return await NombreClienteAsync(conn, businessEntityId);
    }

    public static async Task<Dictionary<int, string>> FoliosFacturaAsync(
        IDbConnection db, IEnumerable<int> idsPedido)
    {
        // MIN keeps one folio per order when several invoices match, compared as strings, so "A10"
        // wins over "A2".
        var filas = await db.QueryAsync<(int IdPedido, string Folio)>(@"
SELECT x.IdPedido, MIN(x.Folio) AS Folio
FROM dbo.Facturas x
WHERE x.TipoDocumento = 1 AND x.IdPedido IN @ids AND x.Folio IS NOT NULL
GROUP BY x.IdPedido;", new { ids = idsPedido.ToArray() });
        // The dictionary holds only orders that have a non-null folio, so callers must allow for
        // missing keys.
        return filas.GroupBy(x => x.IdPedido).ToDictionary(g => g.Key, g => g.First().Folio);
    }

    /// <summary>
    /// A null q becomes an empty string, and LIKE '%%' matches every name, so the first 20 active
    /// products by name are returned.
    /// </summary>
    public static Task<IEnumerable<CotizacionProductoDto>> ProductosVentaAsync(
        IDbConnection db, string? q) => db.QueryAsync<CotizacionProductoDto>(@"
SELECT TOP 20 IdProducto, Nombre, Codigo, Clasificacion1, Clasificacion2 FROM dbo.Productos
WHERE Activo = 1 AND Nombre LIKE N'%' + @q + N'%'
ORDER BY Nombre;", new { q = q ?? "", like = "%" + q + "%" });

    public static async Task<Dictionary<int, decimal>> PreciosListaAsync(
        IDbConnection db, IEnumerable<int> ids)
    {
        var filas = await db.QueryAsync<(int IdProducto, decimal Precio)>(@"
SELECT pp.IdProducto, pp.Precio1 FROM dbo.Productos_Precios pp
JOIN dbo.ListasPrecios lp ON lp.IdListaPrecio = pp.IdListaPrecio
WHERE lp.Numero = 1 AND pp.IdProducto IN @ids;", new { ids = ids.ToArray() });
        // If a product has several matching prices, the first row returned is kept, so
        // ToDictionary never sees a duplicate key.
        return filas.GroupBy(x => x.IdProducto).ToDictionary(g => g.Key, g => g.First().Precio);
    }

    /// <summary>
    /// Codigo prefers the mapping's own code unless it is empty, otherwise the product's code; the
    /// LEFT JOIN keeps mappings with no matching product, leaving Nombre null; rows are not
    /// filtered by company.
    /// </summary>
    public static Task<IEnumerable<MapeoRowDto>> MapeoViejoAsync(IDbConnection db, string[] claves) =>
        db.QueryAsync<MapeoRowDto>(@"
SELECT m.ClaveVieja, m.ProductId, ISNULL(NULLIF(m.CodigoProducto,N''), p.Codigo) AS Codigo,
       p.Nombre, m.ValidadoPor, m.ValidadoEn
FROM dbo.crm_MapeoProductosViejo m
LEFT JOIN dbo.Productos p ON p.IdProducto = m.ProductId
WHERE m.ClaveVieja IN @faltan;", new { faltan = claves });
}
