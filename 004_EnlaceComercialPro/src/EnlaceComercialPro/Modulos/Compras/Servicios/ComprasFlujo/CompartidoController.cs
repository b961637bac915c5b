/*
 * Shared purchase lookups ComprasFlujoController calls as CompartidoController.*, written from its
 * callers: the supplier-key map of the source database (statement not in the source, ComprasFlujoSql)
 * and the store of supplier XML files kept beside the program (ProveedorAssets).
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal static class CompartidoController
{
    /// <summary>SKU → clave del proveedor en la base de origen; vacío sin conexión.</summary>
    internal static async Task<IReadOnlyDictionary<string, string>> ClavesProvAsync(string? cs)
    {
        var mapa = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        if (string.IsNullOrWhiteSpace(cs)) return mapa;
        await using var db = new SqlConnection(cs);
        await db.OpenAsync();
        await using var cmd = new SqlCommand(ComprasFlujoSql.ClavesProveedorPorOrigen, db);
        await using var r = await cmd.ExecuteReaderAsync();
        while (await r.ReadAsync())
            if (!r.IsDBNull(0) && !r.IsDBNull(1)) mapa[r.GetValue(0).ToString()!.Trim()] = r.GetValue(1).ToString()!.Trim();
        return mapa;
    }

    internal static class ProveedorAssets
    {
        internal static string Raiz => Path.Combine(AppContext.BaseDirectory, "ProveedorAssets");

        /// <summary>Contenido del archivo guardado bajo la clave relativa; null si no está.</summary>
        internal static string? Get(string clave)
        {
            var raiz = Path.GetFullPath(Raiz);
            var ruta = Path.GetFullPath(Path.Combine(raiz, clave));
            if (!ruta.StartsWith(raiz + Path.DirectorySeparatorChar, StringComparison.Ordinal) || !File.Exists(ruta)) return null;
            return File.ReadAllText(ruta);
        }
    }
}

internal static class ProveedorBridgeCfg
{
    /// <summary>Fecha de la última escritura en el almacén de archivos del proveedor ("" si aún no existe).</summary>
    internal static string GenPorRefer()
    {
        var raiz = CompartidoController.ProveedorAssets.Raiz;
        return Directory.Exists(raiz) ? Directory.GetLastWriteTime(raiz).ToString("yyyy-MM-dd HH:mm") : "";
    }
}
