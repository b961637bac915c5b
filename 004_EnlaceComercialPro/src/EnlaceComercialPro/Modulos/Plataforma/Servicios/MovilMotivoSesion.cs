/*
 * Maps the stored reason an app session ended, plus an expiry flag, to the message shown when the
 * user must sign in again. Expiry takes priority, and unrecognized reasons fall back to a generic
 * text.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Mapea el <c>revocadoMotivo</c> que se guarda al caer una sesión de SP a un texto
/// amigable para la app — así, si tiene que reingresar, sabe POR QUÉ se le desconectó.
/// </summary>
public static class MovilMotivoSesion
{
    /// <summary>
    /// Returned for null, empty, whitespace-only or unrecognized reasons.
    /// </summary>
    public const string Generico = "Tu sesión en la app terminó. Vuelve a iniciar sesión.";

    /// <param name="vencido">Sesión vencida por inactividad (no requiere revocado).</param>
    /// <param name="diasInactividad">Para el texto del vencimiento.</param>
    /// <param name="maxDispositivos">Para el texto del límite.</param>
    public static string Mensaje(
        string? motivoRevocado,
        bool vencido,
        int diasInactividad,
        int maxDispositivos)
    {
        // Expiry overrides any revocation reason. For example, 30 days gives "Tu sesión expiró por
        // 30 días…".
        if (vencido)
        {
            return $"Tu sesión expiró por {diasInactividad} días sin usar la app. Vuelve a iniciar sesión.";
        }

        // Null becomes empty and surrounding spaces are trimmed before an exact, case-sensitive
        // match. So " renew_web_session " matches, but "Renew_web_session" gets Generico.
        return (motivoRevocado ?? "").Trim() switch
        {
            "renew_sp_user_session" or "renew_web_session" or "renew_session_proyecto"
                => "Iniciaste sesión en otro navegador y cerraste ésta.",
            "reducir_limite_dispositivos"
                => $"Cerraste el cupo de la app (ahora solo se permite {maxDispositivos}).",
            "mismo_dispositivo_relogin" or "nueva_session_mismo_dispositivo"
                => "Iniciaste sesión de nuevo desde esta misma app.",
            "anulacion_tabla_security_sp"
                => "Tu sesión se revocó desde el panel. Vuelve a iniciar sesión.",
            _ => Generico,
        };
    }
}
