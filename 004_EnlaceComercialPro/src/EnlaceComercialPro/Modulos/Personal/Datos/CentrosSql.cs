/*
 * Compile-only stand-in for the statements of the work centres (CentrosSql, read by CentrosDatos).
 * Their text is not in the source: every member answers "", so those queries don't run here.
 */
namespace EnlaceComercialPro.Modulos.Personal.Datos;

internal static class CentrosSql
{
    internal static string Personal => "";
    internal static string PersonalEnFecha => "";
    internal static string NombreOcupado => "";
    internal static string Actualizar => "";
    internal static string Insertar => "";
    internal static string ContarPersonal => "";
    internal static string Zona => "";
    internal static string Eliminar => "";
    internal static string Existe => "";
    internal static string ExisteActivo => "";
    internal static string Historial => "";
    internal static string CambiarCentro => "";
    internal static string Activos => "";
    internal static string ActivosNombre => "";
    internal static string NombreActivo => "";
    internal static string Nombre => "";
    internal static string MatrizActiva => "";
    internal static string ContarMatriz => "";
    internal static string Crear => "";
    internal static string CapacidadHistorial => "";
    internal static string AsignarAltaF => "";
    internal static string AsignarAltaS => "";
    internal static string HistorialF => "";
    internal static string HistorialS => "";
    internal static string ContarPeriodos => "";
    internal static string InsertarPeriodoAutomatico => "";
}
