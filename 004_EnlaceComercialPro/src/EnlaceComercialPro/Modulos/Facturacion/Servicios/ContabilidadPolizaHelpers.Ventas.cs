/*
 * The accounting look-ups that FacturasSDKController.GenerarPolizas (generar-polizas) calls, under the names it
 * uses, joined to the members that do that work under other names (ObtenerDefinicionAsync,
 * ResolverCuentaCatalogoAsync, FacturasPolizaDatos.PlantillaConceptoAsync). The accounting user, the
 * company parameter and the open-period check read tables that are not in the source:
 * ContabilidadVentasSql is a compile-only stand-in (every member ""), so those do not run here.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Facturacion.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services.Contabilidad;

public static partial class ContabilidadPolizaHelpers
{
    public static Task<DefinicionPolizaInfo?> GetDefinicionPolizaInfoAsync(SqlConnection db, int defId, SqlTransaction? trx)
        => ObtenerDefinicionAsync(db, defId, trx);

    // The accounting user the entries are written under; none configured is a configuration error.
    public static async Task<long> GetUsuarioContableIdAsync(SqlConnection db, SqlTransaction? trx)
        => await db.ExecuteScalarAsync<long?>(ContabilidadVentasSql.UsuarioContable, transaction: trx)
           ?? throw new PolizaConfiguracionException("No hay un usuario contable configurado para generar pólizas.");

    // The rounding line's account, by its catalogue alias; missing or unknown is a configuration error.
    public static async Task<PolizaDefinitionEngine.PolizaLinea> GetLineaRedondeoAsync(SqlConnection db, string? cuenta, SqlTransaction? trx)
    {
        if (string.IsNullOrWhiteSpace(cuenta))
            throw new PolizaConfiguracionException("No está configurada la cuenta de redondeo (PolizasVenta:CuentaRedondeo).");
        return await ResolverCuentaCatalogoAsync(db, cuenta, trx)
            ?? throw new PolizaConfiguracionException($"La cuenta de redondeo '{cuenta}' no existe en el catálogo.");
    }

    public static Task<string?> GetParametroAsync(SqlConnection db, string nombre, SqlTransaction? trx)
        => db.ExecuteScalarAsync<string?>(ContabilidadVentasSql.Parametro, new { nombre }, trx);

    public static Task<string?> GetPlantillaConceptoAsync(SqlConnection db, int defId) => FacturasPolizaDatos.PlantillaConceptoAsync(db, defId);

    // Negative when the period of that entry type is closed or missing.
    public static Task<int> ValidarPeriodoAbiertoAsync(SqlConnection db, SqlTransaction trx, int tipoPolizaId, int ejercicio, int periodo)
        => db.ExecuteScalarAsync<int>(ContabilidadVentasSql.PeriodoAbierto, new { tipoPolizaId, ejercicio, periodo }, trx);
}

/* Compile-only stand-in: these statements are not in the source; each answers "". */
internal static class ContabilidadVentasSql
{
    internal static string UsuarioContable => "";
    internal static string Parametro => "";
    internal static string PeriodoAbierto => "";
}
