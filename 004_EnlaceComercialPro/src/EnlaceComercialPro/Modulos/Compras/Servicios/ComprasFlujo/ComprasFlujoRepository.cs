/*
 * Catalogue and settings reads of the purchase flow that ComprasFlujoController's pieces call as
 * ComprasFlujoRepository.*, joined to the module's data classes (ComprasCatalogosDatos,
 * ComprasCfdiRequisitosDatos) and to its product matcher (ProductoSugeridor).
 */
using EnlaceComercialPro.Modulos.Compras.Datos;
using EnlaceComercialPro.Services.Productos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal static partial class ComprasFlujoRepository
{
    /// <summary>La base responde (abre la conexión si hace falta y ejecuta SELECT 1).</summary>
    internal static async Task<bool> PingAsync(SqlConnection conn)
    {
        try
        {
            if (conn.State != System.Data.ConnectionState.Open) await conn.OpenAsync();
            await using var cmd = new SqlCommand("SELECT 1", conn);
            return Convert.ToInt32(await cmd.ExecuteScalarAsync()) == 1;
        }
        catch (SqlException) { return false; }
        catch (InvalidOperationException) { return false; }
    }

    internal static Task<List<object>> BuscarProveedorAsync(SqlConnection conn, string? search) =>
        ComprasCatalogosDatos.ProveedoresAsync(conn, (search ?? "").Trim(), 25);

    internal static Task<ProductoCandidato?> ObtenerProductoPorIdAsync(SqlConnection conn, long productId) =>
        ComprasCatalogosDatos.ProductoCandidatoAsync(conn, productId);

    internal static async Task<List<ProductoCandidato>> BuscarProductosPorDescripcionAsync(SqlConnection conn, string descripcion, string claveProdServ, int topN)
    {
        if (conn.State != System.Data.ConnectionState.Open) await conn.OpenAsync();
        var palabras = ProductoSugeridor.Tokens(descripcion);
        return (await ProductoSugeridor.CandidatosAsync(conn, descripcion, claveProdServ))
            .OrderByDescending(c => ProductoSugeridor.Puntuar(palabras, c, claveProdServ))
            .Take(Math.Max(1, topN)).ToList();
    }

    internal static Task<int> GuardarParametroAsync(SqlConnection db, string clave, string valor, string nombre) =>
        ComprasCfdiRequisitosDatos.GuardarConfigAsync(db, clave, valor, nombre);
}
