/*
 * Links a user's Microsoft or Google mail account in two steps per provider. A start method
 * registers the pending request, whose returned key travels as the OAuth state, and returns a
 * redirect to the provider's consent page. The matching callback uses that state to recover the
 * pending email and exchanges the authorization code for tokens. It then encrypts the refresh
 * token and saves it against the user's email through Dao.Usuarios. The Google callback also
 * confirms that the consented account's address matches the pending email before saving.
 */
using Microsoft.Data.SqlClient;
using System.Net;
using System.Net.Http.Headers;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Holds only configuration and a logger; each callback opens its own HttpClient and SqlConnection
/// and disposes them before returning.
/// </summary>
public sealed class OAuthCorreoServicio(IConfiguration cfg, ILogger<OAuthCorreoServicio> log)
{
    private readonly IConfiguration config = cfg;
    private readonly ILogger<OAuthCorreoServicio> logger = log;

    private string CadenaConexion()
    {
        // The stored connection string is encrypted and is decrypted again on every call, with no
        // caching.
        var cadenaEncriptada = config.GetConnectionString(ConfigScope.PlanCompilacion.CadenaPrincipal) ?? "";
        return CifradoSecretos.Descifrar(cadenaEncriptada);
    }

    /// <summary>
    /// Mal is used for missing setup or bad callback input, while Texto and Html carry the provider
    /// outcome shown to the user.
    /// </summary>
    private static RespuestaOAuth Texto(string s) => new(TipoRespuestaOAuth.Texto, s);
    private static RespuestaOAuth Html(string s) => new(TipoRespuestaOAuth.Html, s);
    private static RespuestaOAuth Mal(string s) => new(TipoRespuestaOAuth.Mal, s);

    public RespuestaOAuth InicioMicrosoft(string baseUrl, string email, string usuario)
    {
        var outlook = config[SuiteConfig.JwtDefaults.MicrosoftClientId] ?? "";
        // Returning here happens before Registrar, so no pending entry is created when the client
        // id is missing.
        if (string.IsNullOrWhiteSpace(outlook)) return Mal(SuiteWeb.Textos.Format(11879));
        var estado = EstadosOAuth.Nuevo(email, usuario);
        // Falls back to the "common" tenant when none is configured; the token call below repeats
        // this lookup so both requests target the same tenant.
        var tenant = config[SuiteConfig.JwtDefaults.MicrosoftTenant] ?? "common";
        // offline_access is what makes Microsoft return the refresh_token read in the callback;
        // every query value is escaped because the base URL, email-derived state and scopes
        // contain reserved characters.
        return new RespuestaOAuth(TipoRespuestaOAuth.Redirigir, $"https://login.microsoftonline.com/{tenant}/oauth2/v2.0/authorize?client_id={Uri.EscapeDataString(outlook)}&redirect_uri={Uri.EscapeDataString(baseUrl + SuiteIntegration.oAuthCorreoMicrosoftRegreso)}&response_type=code&response_mode=query&scope={Uri.EscapeDataString("openid profile offline_access https://graph.microsoft.com/Mail.Send")}&state={Uri.EscapeDataString(estado)}&prompt=select_account");
    }

    public async Task<RespuestaOAuth> RegresoMicrosoftAsync(string baseUrl, string code, string state, string error)
    {
        // The provider's error text comes from the query string, so it is HTML-encoded before
        // being shown.
        if (!string.IsNullOrWhiteSpace(error)) return Texto(System.Web.HttpUtility.HtmlEncode(error));
        if (string.IsNullOrWhiteSpace(code) || string.IsNullOrWhiteSpace(state)) return Mal(SuiteWeb.Textos.Format(11880));
        // A null result, such as an unknown state, ends the flow before any token request is made.
        var pendiente = EstadosOAuth.Consumir(state);
        if (pendiente is null) return Mal(SuiteWeb.Textos.Format(11881));
        if (string.IsNullOrEmpty(pendiente.Email)) return Mal(SuiteWeb.Textos.Format(11885));
        // redirect_uri must be built exactly as in InicioMicrosoft, because the token endpoint
        // rejects a code redeemed with a different redirect URI.
        var form = new Dictionary<string, string>
        {
            ["client_id"] = config[SuiteConfig.JwtDefaults.MicrosoftClientId] ?? "",
            ["client_secret"] = CifradoSecretos.Descifrar(config[SuiteConfig.JwtDefaults.MicrosoftClientSecret] ?? ""),
            ["code"] = code,
            ["redirect_uri"] = baseUrl + SuiteIntegration.oAuthCorreoMicrosoftRegreso,
            ["grant_type"] = "authorization_code"
        };
        using var http = new HttpClient();
        var tenant = config[SuiteConfig.JwtDefaults.MicrosoftTenant] ?? "common";
        var tokenResp = await http.PostAsync($"https://login.microsoftonline.com/{tenant}/oauth2/v2.0/token", new FormUrlEncodedContent(form));
        var tokenStr = await tokenResp.Content.ReadAsStringAsync();
        if (!tokenResp.IsSuccessStatusCode)
        {
            // Only the status code and body length are logged, keeping the token endpoint's
            // response body out of the logs.
            logger.LogWarning(SuiteWeb.Textos.Format(11882), (int)tokenResp.StatusCode, tokenStr?.Length ?? 0);
            return Texto(SuiteWeb.Textos.Format(11883));
        }
        using var tokenDoc = JsonDocument.Parse(tokenStr);
        // The access token and ID token are ignored; only the long-lived refresh token is kept.
        var refresh = tokenDoc.RootElement.TryGetProperty("refresh_token", out var refreshElem) ? refreshElem.GetString() : null;
        if (refresh is null) return Texto(SuiteWeb.Textos.Format(32451));
        using var cn = new SqlConnection(CadenaConexion());
        await cn.OpenAsync();
        // The token is saved under the email from the pending request, encrypted before it reaches
        // the database.
        await Dao.Usuarios.guardarTokenOAuth(cn, pendiente.Email, CifradoSecretos.Cifrar(refresh), 3);
        return Html(SuiteWeb.Textos.Format(32452));
    }

    public RespuestaOAuth InicioGoogle(string baseUrl, string email, string usuario)
    {
        var google = config[SuiteConfig.JwtDefaults.GoogleClientId] ?? "";
        if (string.IsNullOrWhiteSpace(google)) return Mal(SuiteWeb.Textos.Format(11876));
        var estado = EstadosOAuth.Nuevo(email, usuario);
        const string scope = "https://www.googleapis.com/auth/userinfo.email https://www.googleapis.com/auth/gmail.send";
        // access_type=offline together with prompt=consent makes Google issue a refresh token on
        // every consent; login_hint preselects the expected account.
        return new RespuestaOAuth(TipoRespuestaOAuth.Redirigir, $"https://accounts.google.com/o/oauth2/v2/auth?client_id={Uri.EscapeDataString(google)}&redirect_uri={Uri.EscapeDataString(baseUrl + SuiteIntegration.oAuthCorreoGoogleRegreso)}&response_type=code&access_type=offline&prompt=consent&scope={Uri.EscapeDataString(scope)}&state={Uri.EscapeDataString(estado)}&login_hint={Uri.EscapeDataString(email)}");
    }

    public async Task<RespuestaOAuth> RegresoGoogleAsync(string baseUrl, string code, string state, string error)
    {
        if (!string.IsNullOrWhiteSpace(error)) return Html(System.Web.HttpUtility.HtmlEncode(error));
        if (string.IsNullOrWhiteSpace(code)) return Mal(SuiteWeb.Textos.Format(11880));
        var pendiente = EstadosOAuth.Consumir(state);
        if (pendiente is null) return Html(SuiteWeb.Textos.Format(11877));
        var login = new Dictionary<string, string> { ["client_id"] = config[SuiteConfig.JwtDefaults.GoogleClientId] ?? "", ["client_secret"] = CifradoSecretos.Descifrar(config[SuiteConfig.JwtDefaults.GoogleClientSecret] ?? ""), ["code"] = code, ["redirect_uri"] = baseUrl + SuiteIntegration.oAuthCorreoGoogleRegreso, ["grant_type"] = "authorization_code" };
        using var http = new HttpClient();
        var tokenResp = await http.PostAsync(SuiteIntegration.oAuthGoogleToken, new FormUrlEncodedContent(login));
        var tokenStr = await tokenResp.Content.ReadAsStringAsync();
        if (!tokenResp.IsSuccessStatusCode)
        {
            logger.LogWarning(SuiteWeb.Textos.Format(11878), (int)tokenResp.StatusCode, tokenStr?.Length ?? 0);
            return Html(SuiteWeb.Textos.Format(29312));
        }
        using var tokenDoc = JsonDocument.Parse(tokenStr);
        var refresh = tokenDoc.RootElement.TryGetProperty("refresh_token", out var refreshElem) ? refreshElem.GetString() : null;
        if (refresh is null) return Html(SuiteWeb.Textos.Format(11884));
        // The access token is used only once, to ask Google which address actually consented.
        var access = tokenDoc.RootElement.TryGetProperty(SuiteConfig.JwtDefaults.AccessToken, out var accessElem) ? accessElem.GetString() ?? "" : "";
        var email = "";
        if (!string.IsNullOrWhiteSpace(access))
        {
            using var req = new HttpRequestMessage(HttpMethod.Get, SuiteIntegration.oAuthGoogleUserInfo);
            req.Headers.Authorization = new AuthenticationHeaderValue(SuiteCore.Constantes.EsquemaBearer, access);
            // A failed userinfo call leaves email empty, which ends in the error response below.
            var respMe = await http.SendAsync(req);
            if (respMe.IsSuccessStatusCode)
            {
                using var meDoc = JsonDocument.Parse(await respMe.Content.ReadAsStringAsync());
                email = (meDoc.RootElement.TryGetProperty("email", out var emailElem) ? emailElem.GetString() : null) ?? "";
            }
        }
        if (string.IsNullOrWhiteSpace(email)) return Html(SuiteWeb.Textos.Format(11885));
        if (!email.Equals(pendiente.Email, StringComparison.OrdinalIgnoreCase)) return Html(System.Web.HttpUtility.HtmlEncode(SuiteWeb.Textos.Format(29313) + pendiente.Email));
        using var cn = new SqlConnection(CadenaConexion());
        await cn.OpenAsync();
        // The verified Google address is saved, which equals the pending email apart from letter
        // case.
        await Dao.Usuarios.guardarTokenOAuth(cn, email, CifradoSecretos.Cifrar(refresh), 2);
        return Html(System.Web.HttpUtility.HtmlEncode(SuiteWeb.Textos.Format(32453) + email));
    }
}
