/*
 * Compile-only stand-in for the statements of the IDSE tray (downloaded emissions and batches and the
 * batch movements), read by EmisionIdseDb and ConstanciasIdseDb. Their tables are not in the source:
 * every member answers "", so these queries don't run here.
 */
namespace EnlaceComercialPro.Modulos.Personal.Datos;

internal static class IdseSql
{
    internal static string EmisionesListar => "";
    internal static string EmisionObtener => "";
    internal static string EmisionGuardar => "";
    internal static string LotesListar => "";
    internal static string LoteArchivos => "";
    internal static string LoteConstancia => "";
    internal static string LoteGuardar => "";
    internal static string LoteMovimientos => "";
    internal static string LoteMovimientosPorNss => "";
    internal static string LoteMovimientoGuardar => "";
}
