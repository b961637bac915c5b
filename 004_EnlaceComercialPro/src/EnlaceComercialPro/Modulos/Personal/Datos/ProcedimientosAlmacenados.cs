/*
 * Compile-only stand-in for the stored-procedure names of the HR data classes (ProcedimientosAlmacenados,
 * read by ImssDatos and MovilPersonalDatos). Its contents are not in the source: every member answers
 * "", so the IMSS lists and the mobile dashboard lists do not run here.
 */
namespace EnlaceComercialPro.Modulos.Personal.Datos;

internal static class ProcedimientosAlmacenados
{
    internal static string ImssCapturadosDeNss => "";
    internal static string ImssEmisionesLista => "";
    internal static string ImssEmisionObtenerPorId => "";
    internal static string ImssLotesLista => "";
    internal static string ImssLoteObtenerPorId => "";
    internal static string TablaEmpleados => "";
    internal static string MovimientosPorPresentarListar => "";
    internal static string ExpedientesObtenerParaBaja => "";
    internal static string ExpedientesObtenerParaAltaImss => "";
}
