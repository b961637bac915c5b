/*
 * Compile-only stand-in for the statements of the clock-in links (GaSql, read by AsistenciaEnlace:
 * the Enlace_Checadas table check, the phone lookup, the link insert and its origin/creator
 * updates, the lookup by hash and the Config read). Its contents are not in the source and the
 * source's own SQL never names that table: every member answers "", so links are not created or
 * found here.
 */
namespace EnlaceComercialPro.Shared.Dapper.Sql;

internal static class GaSql
{
    internal static string XIW => "";
    internal static string XIY => "";
    internal static string XJA => "";
    internal static string XJB => "";
    internal static string XJC => "";
    internal static string XJD => "";
    internal static string XJE => "";
    internal static string XJF => "";
    internal static string XJG => "";
}
