/*
 * ImportadorRegistro, written from its caller (ProductosSDKController.ImportacionEjecutar.cs, the JSON product import):
 * each step joins the module's spreadsheet-import engine, which holds them under other names
 * (ProductosImportDatos for the reads and writes inside the import's transaction, ImportExcelReglas
 * for a row's defaults and checks, ProductoImportActualizacion for merging a row into the product).
 */
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

/// <summary>
/// Gives the JSON product import one set of steps over the spreadsheet-import engine, each a
/// one-line forward. The reads and writes go to ProductosImportDatos: existing keys, current
/// products, currencies, categories, inserts and updates. All of them take the caller's connection
/// and transaction, so an import commits or rolls back as one. Row defaults and checks go to
/// ImportExcelReglas and merging to ProductoImportActualizacion, and these take no connection.
/// </summary>
public static class ImportadorRegistro
{
    public static Task<HashSet<string>> ConsultarExistentesAsync(SqlConnection db, List<string> claves, SqlTransaction tx)
        => ProductosImportDatos.ClavesBloqueadasAsync(db, claves, tx);

    /// <summary>
    /// Nothing is returned, so any defaults land on the row object passed in.
    /// </summary>
    public static void ResolverFila(ImportRow fila) => ImportExcelReglas.NormalizarFila(fila);

    public static Task<Dictionary<string, long>> MapaDivisasAsync(SqlConnection db, SqlTransaction tx)
        => ProductosImportDatos.MonedasAsync(db, tx);

    /// <summary>
    /// bloquear is forwarded as given. Each key maps to a list because one key can match more than
    /// one current product.
    /// </summary>
    public static Task<Dictionary<string, List<ProductoImportActual>>> ConsultarActualesPorKeyAsync(SqlConnection db, List<string> claves,
        SqlTransaction tx, bool bloquear)
        => ProductosImportDatos.ActualesAsync(db, claves, tx, bloquear);

    public static ResultadoActualizacion FusionarCambios(ImportRow fila, ProductoImportActual actual, ImpuestosEmpresa impuestos,
        IReadOnlyDictionary<string, long> divisas)
        => ProductoImportActualizacion.Calcular(fila, actual, impuestos, divisas);

    /// <summary>
    /// The SAT key sets, the company taxes and the currency map are all arguments, so they must be
    /// loaded before any row is checked.
    /// </summary>
    public static string? ValidarFila(ImportRow fila, HashSet<string> clavesProdServ, HashSet<string> clavesUnidad, ImpuestosEmpresa impuestos,
        IReadOnlyDictionary<string, long> divisas)
        => ImportExcelReglas.ValidarFila(fila, clavesProdServ, clavesUnidad, impuestos, divisas);

    /// <summary>
    /// The null-forgiving operator only quiets the compiler. The dictionary reaches
    /// ActualizarProductoAsync as it is, null values included.
    /// </summary>
    public static Task AplicarActualizacionAsync(SqlConnection db, SqlTransaction tx, long productId, IReadOnlyDictionary<string, object?> set)
        => ProductosImportDatos.ActualizarProductoAsync(db, tx, productId, set!);

    /// <summary>
    /// Comparing names against the set from Categorias1ExistentesAsync tells a caller which
    /// categories are new before this insert. The same holds for level 2.
    /// </summary>
    public static Task CrearCategoria1Async(SqlConnection db, SqlTransaction tx, string categoria)
        => ProductosImportDatos.InsertarCategoria1Async(db, tx, categoria);

    public static Task CrearCategoria2Async(SqlConnection db, SqlTransaction tx, string categoria)
        => ProductosImportDatos.InsertarCategoria2Async(db, tx, categoria);

    public static Task<long> DivisaPorDefectoAsync(SqlConnection db, SqlTransaction tx) => ProductosImportDatos.MonedaEmpresaAsync(db, tx);

    public static Task<HashSet<string>> Categorias1ExistentesAsync(SqlConnection db, SqlTransaction tx) => ProductosImportDatos.Categorias1Async(db, tx);

    public static Task<HashSet<string>> Categorias2ExistentesAsync(SqlConnection db, SqlTransaction tx) => ProductosImportDatos.Categorias2Async(db, tx);

    /// <summary>
    /// monedaId is a plain long, so a currency must be resolved first, for example through
    /// MapaDivisasAsync or DivisaPorDefectoAsync.
    /// </summary>
    public static Task<long> InsertarProductoAsync(SqlConnection db, SqlTransaction tx, ImportRow fila, long taxTypeId, decimal tasa, long monedaId)
        => ProductosImportDatos.InsertarProductoAsync(db, tx, fila, taxTypeId, tasa, monedaId);
}
