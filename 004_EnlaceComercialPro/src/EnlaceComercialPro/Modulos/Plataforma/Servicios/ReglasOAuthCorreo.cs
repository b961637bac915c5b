/*
 * Builds the Microsoft and Google authorization and token URLs for linking a mailbox, and holds
 * the fixed messages and HTML pages the callbacks return. A link goes through four steps: build
 * the authorization URL with a redirect URI and a state value, read the refresh token from the
 * token response with RefreshToken, take the verified email from the userinfo response with
 * CorreoVerificado, and compare it with the chosen mailbox using CoincideBuzon. CoincideBuzon
 * trims both sides and ignores case, and a blank chosen mailbox accepts any authorized account. No
 * member keeps state or makes a network call.
 */
using System.Text.Json;
using System.Web;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Lógica pura de los flujos OAuth del enlace de buzones (Microsoft Azure AD y Google),
/// extraída de Program.cs. Sin HttpContext, sin DbContext, sin llamadas de red: las piezas
/// que sí dependen del mundo (intercambio de código por token, userinfo) se quedan en
/// Program.cs, que es el único sitio que crea HttpClient.
/// </summary>
public static class ReglasOAuthCorreo
{
    // ── Rutas de los callbacks registradas en cada consola OAuth ──
    // Son parte del contrato: el redirect_uri de la URL de autorización y el del token
    // deben ser idénticos, y la URL de la consola tiene que coincidir, carácter a carácter,
    // con la que se envía.
    public const string RutaMicrosoft = "/api/oauth/callback";
    public const string RutaGoogle    = "/api/oauth/google/callback";

    // ── Alcances (scopes) de los dos flujos ──
    public const string ScopesMicrosoft =
        "offline_access https://outlook.office.com/IMAP.AccessAsUser.All https://outlook.office.com/SMTP.Send";
    /// <summary>
    /// The openid and email scopes are what make Google's userinfo response carry the email and
    /// email_verified claims that CorreoVerificado reads.
    /// </summary>
    public const string ScopesGoogle =
        "https://mail.google.com/ openid email profile";

    // ── Endpoints de token: el de autorización ya lleva el tenant/común embebido ──
    public const string TokenGoogle    = "https://oauth2.googleapis.com/token";
    /// <summary>
    /// This is the OpenID userinfo endpoint, whose JSON carries the email claims checked by
    /// CorreoVerificado.
    /// </summary>
    public const string UserInfoGoogle = "https://openidconnect.googleapis.com/v1/userinfo";

    // ── Mensajes ──
    public const string MsgSinClientIdMicrosoft =
        "El ClientID de Azure AD no está configurado en appsettings.json bajo AzureAD:ClientId";
    public const string MsgParametros          = "Parámetros inválidos desde OAuth provider.";
    public const string MsgEstadoInvalido      =
        "Estado inválido o expirado. Vuelve a iniciar el enlace del buzón desde el Portal.";
    public const string MsgSinBuzon            = "No se pudo determinar el buzón a enlazar.";
    public const string MsgFalloMicrosoft      =
        "No se pudo completar el enlace con Microsoft. Revisa la configuración de Azure AD e intenta de nuevo.";
    public static string MsgErrorMicrosoft(string error) => $"Error autenticando con Microsoft: {error}";
    /// <summary>
    /// This message fits the case where RefreshToken returns null or an empty string for a
    /// Microsoft token response.
    /// </summary>
    public const string MsgSinRefreshMicrosoft =
        "Error crítico: Microsoft no retornó el refresh_token. Asegúrate de pedir offline_access.";
    public const string HtmlListoMicrosoft     =
        "<html><script>alert('Buzón enlazado correctamente con Azure AD. Ya puedes cerrar esta ventana.'); window.close();</script></html>";

    public const string MsgSinClientIdGoogle =
        "GoogleOAuth:ClientId no está configurado en appsettings.json. Crea credenciales en https://console.cloud.google.com/apis/credentials";
    public const string MsgSinCodigoGoogle    = "Faltó el código de autorización de Google.";
    public const string HtmlEstadoInvalido    =
        "<html><body><h3>Estado inválido o expirado.</h3><p>Vuelve a iniciar el enlace del buzón desde el Portal.</p></body></html>";
    public const string HtmlSinRefreshGoogle  =
        "<html><body><h3>Google no devolvió refresh_token</h3><p>Revoca el acceso en https://myaccount.google.com/permissions e intenta de nuevo (debe pedirse access_type=offline + prompt=consent).</p></body></html>";
    /// <summary>
    /// This page fits the case where CorreoVerificado returns an empty string, either because no
    /// email came back or because it was not marked verified.
    /// </summary>
    public const string HtmlSinVerificado    =
        "<html><body><h3>Google no confirmó un correo verificado para esta cuenta.</h3><p>Vuelve a enlazar el buzón con la cuenta correcta.</p></body></html>";
    public const string HtmlFalloGoogle       =
        "<html><body><h3>Error negociando token con Google</h3><p>Revisa la configuración de Google y vuelve a intentarlo; el detalle quedó en el registro del portal.</p></body></html>";
    /// <summary>
    /// The provider's error text is HTML-encoded, so characters such as &lt; or &amp; show as text
    /// rather than markup.
    /// </summary>
    public static string HtmlErrorGoogle(string error) =>
        $"<html><body><h3>Google devolvió un error</h3><p>{HttpUtility.HtmlEncode(error)}</p></body></html>";
    /// <summary>
    /// The chosen mailbox is HTML-encoded before it goes into the page, the same as the error text
    /// in HtmlErrorGoogle.
    /// </summary>
    public static string HtmlNoCoincide(string buzon) =>
        $"<html><body><h3>La cuenta autorizada no coincide con el buzón elegido</h3><p>Elige una cuenta cuyo correo sea <b>{HttpUtility.HtmlEncode(buzon)}</b> y vuelve a intentarlo.</p></body></html>";
    public static string HtmlListoGoogle(string correo) =>
        $"<html><script>alert('Buzón {HttpUtility.HtmlEncode(correo)} enlazado correctamente con Google. Ya puedes cerrar esta ventana.'); window.close();</script></html>";

    // ── URLs de los dos providers (interpolación de constantes y parámetros) ──
    public static string UrlMicrosoft(string tenantId, string clientId, string redirectUri, string state) =>
        $"https://login.microsoftonline.com/{tenantId}/oauth2/v2.0/authorize" +
        $"?client_id={clientId}" +
        $"&response_type=code" +
        $"&redirect_uri={Uri.EscapeDataString(redirectUri)}" +
        $"&prompt=select_account" +
        $"&scope={Uri.EscapeDataString(ScopesMicrosoft)}" +
        $"&state={state}";

    /// <summary>
    /// The tenant goes in the same path segment as in UrlMicrosoft, so the code is exchanged at the
    /// same authority that issued it.
    /// </summary>
    public static string TokenMicrosoft(string tenantId) =>
        $"https://login.microsoftonline.com/{tenantId}/oauth2/v2.0/token";

    /// <summary>
    /// access_type=offline together with a consent prompt is the combination that
    /// HtmlSinRefreshGoogle names for getting a refresh token; login_hint is added only when email
    /// is non-empty, and every caller value is escaped.
    /// </summary>
    public static string UrlGoogle(string clientId, string redirectUri, string state, string email) =>
        "https://accounts.google.com/o/oauth2/v2/auth" +
        $"?client_id={Uri.EscapeDataString(clientId)}" +
        $"&response_type=code" +
        $"&redirect_uri={Uri.EscapeDataString(redirectUri)}" +
        $"&scope={Uri.EscapeDataString(ScopesGoogle)}" +
        $"&access_type=offline" +
        $"&prompt=consent select_account" +
        (string.IsNullOrEmpty(email) ? "" : $"&login_hint={Uri.EscapeDataString(email)}") +
        $"&state={Uri.EscapeDataString(state)}";
    /// <summary>
    /// There are three outcomes: a missing property gives null, a JSON null gives an empty string,
    /// and a string gives its value; any other value kind makes GetString throw.
    /// </summary>
    public static string? RefreshToken(JsonElement respuesta) =>
        respuesta.TryGetProperty("refresh_token", out var rt) ? rt.GetString() ?? "" : null;

    /// Google marca el correo verificado con el claim `email_verified`, que según el JSON de
    /// userinfo llega o como booleano `true` o como el string "true". Es la prueba de que la
    /// cuenta autorizada posee el correo que declara.
    public static string CorreoVerificado(JsonElement userInfo)
    {
        // A missing email claim and a JSON null email both become an empty string.
        var email = userInfo.TryGetProperty("email", out var ev) ? ev.GetString() ?? "" : "";
        // Only the JSON literal true or the string "true" in any letter case counts as verified,
        // so false, "1" or a missing claim all fail.
        var verificado = userInfo.TryGetProperty("email_verified", out var vv)
            && (vv.ValueKind == JsonValueKind.True
                || (vv.ValueKind == JsonValueKind.String
                    && string.Equals(vv.GetString(), "true", StringComparison.OrdinalIgnoreCase)));
        // Given {"email":"a","email_verified":"TRUE"} this returns "a", and given {"email":"a"} it
        // returns "", so an empty result covers both no email and no verification.
        return verificado ? email : "";
    }

    /// El correo que autorizó no tiene por qué coincidir con el buzón elegido en la URL: si no
    /// comprobamos, el token de una cuenta ajena se guarda bajo el buzón elegido y queda
    /// oculto, sin vincular a ningún vendedor.
    public static bool CoincideBuzon(string correoAutorizado, string buzonElegido) =>
        string.IsNullOrWhiteSpace(buzonElegido) || string.Equals(
            correoAutorizado.Trim(), buzonElegido.Trim(), StringComparison.OrdinalIgnoreCase);
}
