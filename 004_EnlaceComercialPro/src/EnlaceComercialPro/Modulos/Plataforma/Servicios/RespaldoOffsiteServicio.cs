//Servicio de respaldo offsite cloud (Google Drive): config en `config_respaldo` + OAuth.
//El refresh-token y la passphrase se guardan encriptados; nunca se exponen en el estado.
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using Microsoft.Data.SqlClient;
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Respaldo offsite a Google Drive (OAuth web). Config → `config_respaldo`.
/// El refresh-token y la passphrase se guardan encriptados.</summary>
public sealed class RespaldoOffsiteServicio
{
    /// <summary>
    /// Reads and writes the off-site backup settings as keyed values in the config_respaldo and
    /// configuracion tables, opening a fresh SqlConnection per call through AbrirAsync.
    /// ConectarAsync exchanges a sign-in code for a refresh token and stores it through
    /// ConexionEncriptada.Encriptar, while CuentaDriveAsync reverses that with Desencriptar and
    /// returns the token and folder that ProbarDriveAsync takes. EstadoAsync reports only whether
    /// the token and passphrase are non-empty, never their values. ActivarAsync needs a stored
    /// token and passphrase before it writes respaldo_offsite_activo as "1", and DesconectarAsync
    /// blanks the token and account and forces that flag to "0". ConectarAsync, ActivarAsync,
    /// DesconectarAsync and GuardarPassphraseAsync record each change with Sql.BitacoraAsync.
    /// </summary>
    private readonly IConfiguration _cfg;
    /// <summary>
    /// Connection string, run through ConexionEncriptada.Desencriptar once in the constructor; a
    /// missing entry is passed on as an empty string.
    /// </summary>
    private readonly string _cs;
    public const string ScopeDrive = "https://www.googleapis.com/auth/drive.file openid email";

    public RespaldoOffsiteServicio(IConfiguration config)
    {
        _cfg = config;
        _cs = ConexionEncriptada.Desencriptar(_cfg.GetConnectionString("SistemaDRABETRO") ?? "");
    }

    public string ClientId => _cfg["OAuthGoogle:ClientId"] ?? "";
    /// <summary>
    /// Read and decrypted on every access rather than held in a field, and only sent to the token
    /// endpoint and OffsiteDrive, never returned by EstadoAsync.
    /// </summary>
    private string ClientSecret => ConexionEncriptada.Desencriptar(_cfg["OAuthGoogle:ClientSecret"] ?? "");

    /// <summary>
    /// The caller owns the returned open connection; every method here disposes it with await
    /// using.
    /// </summary>
    private async Task<SqlConnection> AbrirAsync()
    {
        var c = new SqlConnection(_cs);
        await c.OpenAsync();
        return c;
    }

    /// <summary>Estado actual: {connected, email, hasPassphrase, enabled, folder, lastOk, lastError, clientConfigured}.
    /// NO expone client_secret ni tokens.</summary>
    public async Task<object> EstadoAsync()
    {
        await using var c = await AbrirAsync();
        var refreshToken = await c.GetAsync("config_respaldo", "0x01", "offsite_drive_refresh_token");
        var passphrase = await c.GetAsync("config_respaldo", "0x01", "offsite_passphrase");
        var cuenta = await c.GetAsync("config_respaldo", "0x01", "offsite_drive_cuenta");
        // Only this key lives in configuracion and has a default of "0", so an unset flag reads as
        // off; enabled is true only for the exact string "1".
        var activo = await c.GetAsync("configuracion", "0x01", "respaldo_offsite_activo", "0");
        var carpeta = await c.GetAsync("config_respaldo", "0x01", "offsite_drive_carpeta");
        var ultimoOk = await c.GetAsync("config_respaldo", "0x01", "offsite_ultimo_ok");
        var ultimoError = await c.GetAsync("config_respaldo", "0x01", "offsite_ultimo_error");
        // Secrets appear only as booleans in this anonymous object, so serializing it exposes
        // neither the token nor the passphrase.
        return new
        {
            connected = !Convierte.EsVacio(refreshToken),
            email = cuenta ?? "",
            hasPassphrase = !Convierte.EsVacio(passphrase),
            enabled = activo == "1",
            folder = carpeta ?? "",
            lastOk = ultimoOk ?? "",
            lastError = ultimoError ?? "",
            clientConfigured = !Convierte.EsVacio(ClientId),
        };
    }

    /// <summary>Canjea el code de Google por tokens, encripta el refresh-token y lo guarda en
    /// config_respaldo junto con la cuenta. Devuelve el resultado para la UI (cuenta conectada o error).</summary>
    public async Task<ConexionDrive> ConectarAsync(string code, string redirectUri)
    {
        using var http = new HttpClient { Timeout = TimeSpan.FromSeconds(30) };
        using var tokenResp = await http.PostAsync("https://oauth2.googleapis.com/token",
            new FormUrlEncodedContent(new Dictionary<string, string>
            {
                ["code"] = code,
                ["client_id"] = ClientId,
                ["client_secret"] = ClientSecret,
                ["redirect_uri"] = redirectUri,
                ["grant_type"] = "authorization_code",
            }));
        var json = await tokenResp.Content.ReadAsStringAsync();
        // A failed exchange returns the raw response body as the error text for the UI, and
        // nothing is stored.
        if (!tokenResp.IsSuccessStatusCode)
            return new ConexionDrive(false, "", false, json);
        using var doc = JsonDocument.Parse(json);
        // A successful reply without refresh_token returns a not-connected result with the third
        // flag set and no error text, leaving any stored token untouched.
        if (!doc.RootElement.TryGetProperty("refresh_token", out var rt))
            return new ConexionDrive(false, "", true, null);
        var refreshToken = rt.GetString() ?? "";
        var accessToken = doc.RootElement.TryGetProperty("access_token", out var at) ? at.GetString() ?? "" : "";
        // The email is optional: with no access token or a failed userinfo call, the account is
        // saved as an empty string but the connection still succeeds.
        var cuentaEmail = "";
        if (!Convierte.EsVacio(accessToken))
        {
            using var infoReq = new HttpRequestMessage(HttpMethod.Get,
                "https://www.googleapis.com/oauth2/v2/userinfo");
            infoReq.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            var infoResp = await http.SendAsync(infoReq);
            if (infoResp.IsSuccessStatusCode)
            {
                using var info = JsonDocument.Parse(await infoResp.Content.ReadAsStringAsync());
                if (info.RootElement.TryGetProperty("email", out var em)) cuentaEmail = em.GetString() ?? "";
            }
        }
        // The connection is opened only after both remote calls, so any failure above leaves the
        // database unchanged.
        await using var c = await AbrirAsync();
        await c.SetConfigAsync("config_respaldo", "0x01", "offsite_drive_refresh_token", ConexionEncriptada.Encriptar(refreshToken));
        await c.SetConfigAsync("config_respaldo", "0x01", "offsite_drive_cuenta", cuentaEmail);
        await Sql.BitacoraAsync(c, "sistema", "offsite_conectar", "cuenta de Google Drive conectada: " + cuentaEmail);
        return new ConexionDrive(true, cuentaEmail, false, null);
    }

    /// <summary>
    /// Devuelve el refresh-token desencriptado y la carpeta de Drive. Devuelve null si no hay cuenta conectada.
    /// </summary>
    public async Task<(string token, string carpeta)?> CuentaDriveAsync()
    {
        await using var c = await AbrirAsync();
        var rToken = await c.GetAsync("config_respaldo", "0x01", "offsite_drive_refresh_token");
        // The empty check runs on the decrypted value, and a missing row is passed in as an empty
        // string.
        var refreshToken = ConexionEncriptada.Desencriptar(rToken ?? "");
        if (Convierte.EsVacio(refreshToken)) return null;
        var carpeta = await c.GetAsync("config_respaldo", "0x01", "offsite_drive_carpeta") ?? "";
        return (refreshToken, carpeta);
    }

    /// <summary>
    /// Passes the client credentials together with the given token and folder to
    /// OffsiteDrive.ProbarAsync and returns its string result unchanged.
    /// </summary>
    public Task<string?> ProbarDriveAsync(string token, string carpeta)
        => OffsiteDrive.ProbarAsync(ClientId, ClientSecret, token, carpeta);

    /// <summary>Guarda la carpeta de Google Drive elegida (config_respaldo).</summary>
    public async Task GuardarCarpetaAsync(string carpeta)
    {
        await using var c = await AbrirAsync();
        await c.SetConfigAsync("config_respaldo", "0x01", "offsite_drive_carpeta", carpeta);
    }

    /// <summary>
    /// Returns null on success or a message for the user; switching off skips both checks, so that
    /// path always returns null.
    /// </summary>
    public async Task<string?> ActivarAsync(bool on, string usuario)
    {
        await using var c = await AbrirAsync();
        if (on)
        {
            var rToken = await c.GetAsync("config_respaldo", "0x01", "offsite_drive_refresh_token");
            // Checks only that the stored value is non-empty; the token is neither decrypted nor
            // tested here.
            if (Convierte.EsVacio(rToken))
                return "Conecta tu cuenta de Google Drive (con el botón) antes de activar.";
            var passphrase = await c.GetAsync("config_respaldo", "0x01", "offsite_passphrase");
            if (Convierte.EsVacio(passphrase))
                return "Define la passphrase de cifrado antes de activar.";
        }
        await c.SetConfigAsync("configuracion", "0x01", "respaldo_offsite_activo", on ? "1" : "0");
        await Sql.BitacoraAsync(c, usuario, "offsite_activar", on ? "respaldo offsite Drive activado" : "respaldo offsite Drive desactivado (queda respaldo LOCAL)");
        return null;
    }

    /// <summary>
    /// Clears the token and account and switches off-site backup off; the chosen folder and the
    /// passphrase stay stored.
    /// </summary>
    public async Task DesconectarAsync(string usuario)
    {
        await using var c = await AbrirAsync();
        await c.SetConfigAsync("config_respaldo", "0x01", "offsite_drive_refresh_token", "");
        await c.SetConfigAsync("config_respaldo", "0x01", "offsite_drive_cuenta", "");
        await c.SetConfigAsync("configuracion", "0x01", "respaldo_offsite_activo", "0");
        await Sql.BitacoraAsync(c, usuario, "offsite_desconectar", "cuenta de Google Drive desconectada");
    }

    /// <summary>
    /// Overwrites any earlier passphrase; once it is stored, the passphrase check in ActivarAsync
    /// passes.
    /// </summary>
    public async Task GuardarPassphraseAsync(string passphrase, string usuario)
    {
        await using var c = await AbrirAsync();
        await c.SetConfigAsync("config_respaldo", "0x01","offsite_passphrase",
            ConexionEncriptada.Encriptar(passphrase));
        await Sql.BitacoraAsync(c, usuario, "offsite_passphrase", "passphrase offsite activada");
    }
}
