/*
 * Compile-only stand-in for the statements of NominaReloj and NominaSeguridadPeriodoService
 * (ImportFitController.Confirmar). Their contents are not in the source: every member answers "",
 * so the missing-attendance confirmation does not run against a database here.
 */
namespace EnlaceComercialPro.Modulos.Nomina;

internal static class NominaRelojSql
{
    internal static string Configuracion => "";
    internal static string NominasGeneradas => "";
    internal static string ProcesoPermiteOperar => "";
    internal static string GenerarFaltantes => "";
    internal static string Recalcular => "";
    internal static string AccionAprobacion => "";
    internal static string SoloLectura => "";
    internal static string PersonasRestringidas => "";
}
