/*
 * Lists suppliers and products for the purchase selectors by adding a search fragment to fixed SQL
 * only when the search text has content, and returns each row as an untyped object in a list;
 * ProductoCandidatoAsync instead maps one product row to ProductoCandidato, or returns null when
 * none matches.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Services.Productos;
namespace EnlaceComercialPro.Modulos.Compras.Datos;
/// <summary>
/// Catálogos que Compras lista en sus selectores: proveedores y productos.
/// </summary>
public static class ComprasCatalogosDatos
{
    /// <summary>
    /// Proveedores del desplegable, filtrados por el texto cuando lo hay.
    /// </summary>
    public static async Task<List<object>> ProveedoresAsync(IDbConnection db, string q, int top)
    {
        // Null, empty or whitespace-only text means no filter is applied.
        var filtro = string.IsNullOrWhiteSpace(q) ? "" : SqlSql.ComprasProveedoresFiltroQ;
        string sql = SqlSql.ComprasProveedores + filtro + SqlSql.ComprasProveedoresOrden;
        // q is bound as an empty string when null, so the parameter always has a value.
        return (await db.QueryAsync<object>(sql, new { q = q ?? "", top })).ToList();
    }
    /// <summary>
    /// Productos del proveedor, filtrados por el texto cuando lo hay.
    /// </summary>
    public static async Task<List<object>> ProductosAsync(IDbConnection db, string q, long proveedorId)
    {
        var filtro = string.IsNullOrWhiteSpace(q) ? "" : SqlSql.ComprasFiltroQ;
        // Returns at most 50 rows, limited to the given supplier.
        string sql = $"SELECT TOP (50) Id, Descripcion, CveSat FROM {SqlSql.CatalogoProductosServicios2022} WHERE NumProv = @proveedorId{filtro} ORDER BY Id";
        return (await db.QueryAsync<object>(sql, new { q = q ?? "", proveedorId })).ToList();
    }
    /// <summary>
    /// Productos frecuentes del proveedor, filtrados por el texto cuando lo hay.
    /// </summary>
    public static async Task<List<object>> ProductosFrecuentesAsync(
        IDbConnection db, long proveedorId, string q)
    {
        var filtro = string.IsNullOrWhiteSpace(q) ? "" : SqlSql.ComprasFiltroQ2;
        // Because the WHERE clause fixes NumProv, sorting by NumProv and then Id gives the same
        // order as sorting by Id alone.
        string sql = $"SELECT TOP (50) Id, Descripcion, CveSat FROM {SqlSql.CatalogoProductosServicios2022} WHERE NumProv = @proveedorId{filtro} ORDER BY NumProv, Id";
        return (await db.QueryAsync<object>(sql, new { proveedorId, q = q ?? "" })).ToList();
    }
    /// <summary>
    /// Fila del producto candidato, para revalidarlo contra el catálogo.
    /// </summary>
    public static Task<ProductoCandidato?> ProductoCandidatoAsync(IDbConnection db, long id)
        => db.QueryFirstOrDefaultAsync<ProductoCandidato>(SqlSql.ComprasProductoCandidato, new { id });
}
