/*
 * Compile-only stand-in for the statements of the FIT import's period steps (ImportFitPeriodoDatos:
 * the signed book, the attendance policy and data, the workday and integration tables and the FIT
 * parameters), of ImportFitDatos (the import's cards, configuration, fixed concepts and log) and of
 * the period import of the SynoBex piece (NominaPeriodoGuard's test-period check, its table preparation).
 * Their contents are not in the source: every member answers "", so those steps do not run
 * against a database here.
 */
namespace EnlaceComercialPro.Modulos.Nomina.Datos;

internal static class ImportFitSql
{
    internal static string PeriodoFirmado => "";
    internal static string AsegurarPolitica => "";
    internal static string VaciarAsistencia => "";
    internal static string HayDatos => "";
    internal static string VaciarJornada => "";
    internal static string BorrarIncidenciasIntegracion => "";
    internal static string BorrarCalendarioIntegracion => "";
    internal static string Parametros => "";
    internal static string TieneTarjetas => "";
    internal static string Catalogo => "";
    internal static string Configuracion => "";
    internal static string ConceptosFijosActivos => "";
    internal static string PrepararEmpleados => "";
    internal static string AltaConceptosFijos => "";
    internal static string RegistrarTarjeta => "";
    internal static string BitacoraDisponible => "";
    internal static string RegistrarImportacion => "";
    internal static string PeriodoPrueba => "";
    internal static string PrepararTablas => "";
}
