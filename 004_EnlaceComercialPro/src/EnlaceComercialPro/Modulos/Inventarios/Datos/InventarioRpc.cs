/*
 * Compile-only stand-in for the statements of a product's inventory settings, lots and serials
 * (InventarioRpc, read by ProductosInventarioDatos). Their contents are not in the source: every
 * member answers "", so these reads and the flag save do not run here.
 */
namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

internal static class InventarioRpc
{
    internal static string FlagsPrevioSql => "";
    internal static string GuardarFlagsSp => "";
    internal static string LotesSql => "";
    internal static string LotesLifecycleSql => "";
    internal static string LotesKardexSql => "";
    internal static string SeriesDisponiblesSql => "";
    internal static string SeriesHistorialSql => "";
}
