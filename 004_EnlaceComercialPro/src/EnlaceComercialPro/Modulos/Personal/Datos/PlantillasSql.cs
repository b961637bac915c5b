/*
 * Compile-only stand-in for the statements over the Plantillas schema (PlantillasSql, read by
 * ExpedientesDatos.Plantillas.cs for the payroll import). Their text is not in the source: every
 * member answers "", so the import's reads and writes of HR files, centres and shifts do not run here.
 */
namespace EnlaceComercialPro.Modulos.Personal.Datos;

internal static class PlantillasSql
{
    internal static string InsertarExpediente => "";
    internal static string Identidades => "";
    internal static string Centros => "";
    internal static string HistorialCentrosConFecha => "";
    internal static string MatrizId => "";
    internal static string ContarCentros => "";
    internal static string CrearCentro => "";
    internal static string AsignarCentro => "";
    internal static string HistorialCentro => "";
    internal static string HistorialCentroConFecha => "";
    internal static string ContarAsignacionesCentro => "";
    internal static string AbrirAsignacionCentro => "";
    internal static string BuscarTurno => "";
    internal static string CrearTurno => "";
    internal static string AsignarTurno => "";
    internal static string ContarAsignacionesTurno => "";
    internal static string AbrirAsignacionTurno => "";
}
