/*
 * The connection extensions TmsAdjuntoService calls, joined to TmsAdjuntoDatos, which holds the
 * attachment SQL.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Tms.Datos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>
/// One-line extensions over IDbConnection, each forwarding its arguments to the TmsAdjuntoDatos
/// query for the same purpose.
/// </summary>
internal static class TmsAdjuntoConexionExtensions
{
    public static Task<int> BuscarGastoPorHuellaAsync(this IDbConnection c, int viajeId, string huella, int operadorId) => TmsAdjuntoDatos.GastoConMismoArchivoAsync(c, viajeId, huella, operadorId);
    public static Task<int> ContarGastosPorUuidAsync(this IDbConnection c, string uuidMayusculas) => TmsAdjuntoDatos.GastosConUuidAsync(c, uuidMayusculas);
    public static Task<decimal> ObtenerImporteGastoAsync(this IDbConnection c, int gastoId) => TmsAdjuntoDatos.ImporteAsync(c, gastoId);
    /// <summary>
    /// This one awaits instead of returning the task, with the same result: the attachment URL or
    /// null.
    /// </summary>
    public static async Task<string?> ObtenerAdjuntoUrlGastoAsync(this IDbConnection c, int gastoId) => await TmsAdjuntoDatos.AdjuntoUrlAsync(c, gastoId);
    public static Task<int> ContarGastosConAdjuntoAsync(this IDbConnection c, string rel, int gastoId) => TmsAdjuntoDatos.OtrosConMismoAdjuntoAsync(c, rel, gastoId);
}
