/*
 * Compile-only stand-in for HelpDeskRepository's string table (StrRds.Get("sql_NNNN"/"txt_NNNN")).
 * Its contents are not in the source: every key answers "", so the help-desk repository's queries
 * do not run here.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;

internal static class StrRds
{
    internal static string Get(string clave) => "";
}
