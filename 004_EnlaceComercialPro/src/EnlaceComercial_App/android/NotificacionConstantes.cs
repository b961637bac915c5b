/*
 * Holds the notification type string the app's handler switches on; "soporte" matches the value
 * the help-desk worker passes when notifying agents.
 */
namespace EnlaceComercial_App.android;

/// <summary>
/// Mirror del backend Backend/Modulos/Plataforma/Modelos/NotificacionConstantes.cs.
/// Mismo motivo: el campo Tipo de FcmData es string plano y los strings tipados
/// resuelven a compile-time el switch en el handler. Cualquier cambio acá tiene
/// que ir acompañado del cambio en el backend (y en el JSON del payload).
/// </summary>
public static class NotificacionConstantes
{
    public const string TipoSoporte = "soporte";
}
