/*
 * Compile-only stand-in for the statement table Sql that SolicitudesCambioDatos reads (the
 * self-service change requests and data links). Its contents are not in the source: every member
 * answers "", so those statements do not run here.
 */
namespace EnlaceComercialPro.Modulos.Personal.Datos;

internal static class Sql
{
    internal static string SolCambio_AplicarCorreo => "";
    internal static string SolCambio_AplicarEmergencia => "";
    internal static string SolCambio_AplicarTelefono => "";
    internal static string SolCambio_CancelarConNota => "";
    internal static string SolCambio_CancelarPorEnlace => "";
    internal static string SolCambio_CandidatosCelOtro => "";
    internal static string SolCambio_Emergencia => "";
    internal static string SolCambio_EnlaceInsertar => "";
    internal static string SolCambio_EnlaceMarcarUso => "";
    internal static string SolCambio_EnlaceVigente(bool conCodigo) => "";
    internal static string SolCambio_EnlacesRecientes => "";
    internal static string SolCambio_HayPendiente => "";
    internal static string SolCambio_Insertar => "";
    internal static string SolCambio_InsertarDocumento => "";
    internal static string SolCambio_MarcarCapturado => "";
    internal static string SolCambio_PendientePorCampo => "";
    internal static string SolCambio_PorExpediente => "";
    internal static string SolCambio_PorId => "";
    internal static string SolCambio_Reabrir => "";
    internal static string SolCambio_Resolver => "";
    internal static string SolCambio_UltimaPorCampo => "";
    internal static string SolCambio_WorkCoreDatos => "";
    internal static string SolCambio_WorkCoreExpedienteId => "";
}
