/*
 * The data calls of CatalogoProductosServicio under the names it uses, joined to the routines that
 * already hold them (CatalogoProductosDatos, ProductosEdicionDatos, ImpuestosEmpresa). Written from
 * its caller; the only new statement is the product count, which takes its values as parameters.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

/// <summary>
/// Gives the product catalogue service one set of data calls for products, customer prices, taxes,
/// families and SAT keys. Most members pass their arguments unchanged to CatalogoProductosDatos,
/// ProductosEdicionDatos or ImpuestosEmpresa. Only the product count and the SAT check hold logic
/// of their own. Connections and transactions belong to the caller: members that take a
/// SqlTransaction run on it, and the rest run on the bare connection, so the caller decides which
/// steps share one unit of work.
/// </summary>
internal static class CatalogosRepositorio
{
    public static Task<IEnumerable<dynamic>> ListaAsync(SqlConnection db) => CatalogoProductosDatos.ListaAsync(db);

    /// <summary>
    /// tx is nullable here, so the tax list can also be loaded outside a transaction.
    /// </summary>
    public static Task<ImpuestosEmpresa> ListaImpuestosAsync(SqlConnection db, SqlTransaction? tx) => ImpuestosEmpresa.CargarAsync(db, tx);

    public static Task<IEnumerable<dynamic>> PreciosPorProductoAsync(SqlConnection db, long productId) => CatalogoProductosDatos.PreciosClienteAsync(db, productId);

    public static Task<IEnumerable<dynamic>> BuscarClientesAsync(SqlConnection db, string patron) => CatalogoProductosDatos.BuscarClientesAsync(db, patron);

    /// <summary>
    /// With incluirBorrados the row counts whatever DEL holds. Without it, ISNULL turns a null DEL
    /// into 0, so only rows with DEL null or 0 count. A row with DEL=1 gives 1 in the first case
    /// and 0 in the second. The id is sent as a parameter, never spliced into the text.
    /// </summary>
    public static Task<int> ContarProductoAsync(SqlConnection db, long productId, SqlTransaction tx, bool incluirBorrados) =>
        db.ExecuteScalarAsync<int>(
            incluirBorrados
                ? "SELECT COUNT(*) FROM dll_STOCKS WHERE ID = @productId"
                : "SELECT COUNT(*) FROM dll_STOCKS WHERE ID = @productId AND ISNULL(DEL, 0) = 0",
            new { productId }, tx);

    public static Task<int> ContarClienteAsync(SqlConnection db, long customerId, SqlTransaction tx) => CatalogoProductosDatos.ClienteVivoAsync(db, customerId, tx);

    public static Task<(double? Precio, bool Habia)> ProductoCambioAsync(SqlConnection db, long productId, long customerId, SqlTransaction tx) =>
        CatalogoProductosDatos.PrecioClienteActualAsync(db, productId, customerId, tx);

    /// <summary>
    /// Its habia argument has the same type as the Habia value ProductoCambioAsync returns, so a
    /// caller can read and then write on the same transaction.
    /// </summary>
    public static Task<int> UpsertPrecioClienteAsync(SqlConnection db, long productId, long customerId, decimal precio, bool habia, SqlTransaction tx) =>
        CatalogoProductosDatos.GuardarPrecioClienteAsync(db, productId, customerId, precio, habia, tx);

    public static Task<string?> ObtenerCodigoProductoAsync(SqlConnection db, long productId) => CatalogoProductosDatos.ClaveProductoAsync(db, productId);

    /// <summary>
    /// This read and the delete below take no transaction, so each runs on its own against the
    /// connection.
    /// </summary>
    public static Task<double?> PrecioAnteriorAsync(SqlConnection db, long productId, long customerId) => CatalogoProductosDatos.PrecioClienteAsync(db, productId, customerId);

    public static Task<int> EliminarPrecioClienteAsync(SqlConnection db, long productId, long customerId) => CatalogoProductosDatos.EliminarPrecioClienteAsync(db, productId, customerId);

    /// <summary>Mensaje para el operador si la clave SAT o la clave de unidad capturada no está en el catálogo SAT; null si ambas pasan (vacías no se revisan).</summary>
    public static async Task<string?> SatInvalidoAsync(SqlConnection db, string claveSat, string claveUnidad)
    {
        // The SAT key is checked first, so when both keys are wrong only its message comes back. A
        // null, empty or whitespace-only key is skipped, and the lookups run on the connection
        // without a transaction.
        if (!string.IsNullOrWhiteSpace(claveSat) && !await ProductosEdicionDatos.ClaveProdServExisteAsync(db, claveSat))
            return $"La clave SAT «{claveSat}» no existe en el catálogo del SAT.";
        if (!string.IsNullOrWhiteSpace(claveUnidad) && !await ProductosEdicionDatos.ClaveUnidadExisteAsync(db, claveUnidad))
            return $"La clave de unidad «{claveUnidad}» no existe en el catálogo del SAT.";
        return null;
    }

    public static Task<string?> NombreFamiliaAsync(SqlConnection db, long famId, string literal, SqlTransaction tx) => CatalogoProductosDatos.NombreFamiliaPorIdAsync(db, famId, literal, tx);

    public static Task AsegurarFamiliaAsync(SqlConnection db, string familia, SqlTransaction tx) => CatalogoProductosDatos.AsegurarFamiliaAsync(db, familia, tx);

    public static Task<ProductoGuardarPrevio?> PrevioProductoEnEmpresaAsync(SqlConnection db, long productId, SqlTransaction tx) => CatalogoProductosDatos.PrevioAsync(db, productId, tx);

    /// <summary>
    /// excepto is forwarded as given, nullable, together with the caller's transaction.
    /// </summary>
    public static Task<bool> CodigoDuplicadoAsync(SqlConnection db, string codigo, long? excepto, SqlTransaction tx) => CatalogoProductosDatos.ClaveUsadaAsync(db, codigo, excepto, tx);

    /// <summary>
    /// The update accepts a null tax type and rate, while the insert below needs both, plus unit
    /// and service flag.
    /// </summary>
    public static Task<int> ActualizarProductoAsync(SqlConnection db, long productId, ProductoCapturado p, string codigo, string familia, string claveUnidad,
        long? taxTypeId, decimal? taxPerc, SqlTransaction tx) =>
        CatalogoProductosDatos.ActualizarAsync(db, productId, p, codigo, familia, claveUnidad, taxTypeId, taxPerc, tx);

    public static Task<long> InsertarProductoAsync(SqlConnection db, ProductoCapturado p, string familia, string claveUnidad, string unidad,
        long taxTypeId, decimal taxPerc, bool esServicio, SqlTransaction tx) =>
        CatalogoProductosDatos.InsertarAsync(db, p, familia, claveUnidad, unidad, taxTypeId, taxPerc, esServicio, tx);
}
