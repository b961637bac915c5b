/*
 * SdkProductImportHelper, written from its caller (ProductosSDKController.ImportacionPrevia.cs, the spreadsheet
 * import preview): each step joins the module's spreadsheet-import engine, which holds them under
 * other names (ProductosImportDatos for the reads, ImportExcelReglas for keys, defaults and checks,
 * ProductoImportActualizacion for merging a row into the product). The "unidades" the preview passes
 * to the merge and the check stand where the engine takes its currency map.
 */
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static class SdkProductImportHelper
{
    /// <summary>Live products as (id, name, key).</summary>
    public static async Task<List<(long, string, string)>> GetProductosExistentesAsync(SqlConnection db)
        => (await ProductosImportDatos.NombresVivosAsync(db)).Select(p => (p.ProductID, p.Nombre ?? "", p.Key ?? "")).ToList();

    public static Task<DefaultsImport> GetDefaultsImportAsync(SqlConnection db) => ProductosImportDatos.DefaultsAsync(db);

    public static Task<HashSet<string>> GetAllProductKeysAsync(SqlConnection db) => ProductosImportDatos.TodasLasClavesAsync(db);

    public static string GenerarProductKey(string nombre, ISet<string> usadas) => ImportExcelReglas.ClaveDeNombre(nombre, usadas);

    public static Task<Dictionary<string, long>> GetUnidadesAsync(SqlConnection db, SqlTransaction? tx) => ProductosImportDatos.MonedasAsync(db, tx!);

    public static Task<HashSet<string>> ExistingProductKeysAsync(SqlConnection db, List<string> claves) => ProductosImportDatos.ClavesVivasAsync(db, claves);

    public static Task<List<string>> GetClavesEnUsoAsync(SqlConnection db, List<string> claves) => ProductosImportDatos.ClavesEliminadasAsync(db, claves);

    public static void NormalizarNuevo(ImportRow fila) => ImportExcelReglas.NormalizarFila(fila);

    public static Task<ImpuestosEmpresa> GetEmisorImpuestosAsync(SqlConnection db, SqlTransaction? tx) => ImpuestosEmpresa.CargarAsync(db, tx);

    public static Task<Dictionary<string, List<ProductoImportActual>>> GetProductosActualesAsync(SqlConnection db, List<string> claves,
        SqlTransaction? tx, bool bloquear) => ProductosImportDatos.ActualesAsync(db, claves, tx!, bloquear);

    public static ResultadoActualizacion CombinarConActual(ImportRow fila, ProductoImportActual actual, ImpuestosEmpresa impuestos,
        IReadOnlyDictionary<string, long> unidades) => ProductoImportActualizacion.Calcular(fila, actual, impuestos, unidades);

    public static Task<(HashSet<string> Numericas, HashSet<string> Todas)> GetClavesSatValidasAsync(SqlConnection db, IEnumerable<ImportRow> filas,
        SqlTransaction? tx) => ProductosImportDatos.ClavesSatValidasAsync(db, filas, tx!);

    public static string? Validar(ImportRow fila, HashSet<string> clavesProdServ, HashSet<string> clavesUnidad, ImpuestosEmpresa impuestos,
        IReadOnlyDictionary<string, long> unidades) => ImportExcelReglas.ValidarFila(fila, clavesProdServ, clavesUnidad, impuestos, unidades);
}
