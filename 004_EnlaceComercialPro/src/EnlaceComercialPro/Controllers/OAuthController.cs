/*
 * Links a mailbox to the app through the OAuth 2.0 authorization-code flow for Microsoft and
 * Google, then stores an encrypted refresh token together with fixed IMAP and SMTP settings. For
 * each provider a login action redirects the browser to the provider's consent page, carrying the
 * requested address Base64-encoded in the state parameter, and a callback action trades the
 * returned code for tokens at the provider's token endpoint. Each callback then finds the
 * authenticated address, from the ID token for Microsoft and from the userinfo endpoint for
 * Google. It adds any missing OAuth columns and updates or inserts the account row: Microsoft
 * accounts go to ECP_EmailAccounts and Google accounts to dbo.SmtpEmailAccounts.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Dapper;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Controllers
{
    /// <summary>
    /// Authorization applies to the whole controller, but the login and callback actions opt out
    /// with AllowAnonymous, so DebugDB is the only action that still requires it.
    /// </summary>
    [Route("api/oauth")]
    [ApiController]
    [Authorize]
    public class OAuthController : ControllerBase
    {
        private readonly IConfiguration _config;
        private readonly string _connectionString;

        public OAuthController(IConfiguration config)
        {
            _config = config;
            // The connection string is kept encrypted in configuration and decrypted when the
            // controller is constructed; a missing entry passes an empty string to Decrypt.
            _connectionString = SecureConfigService.Decrypt(config.GetConnectionString("ConexionZALSAZO") ?? "");
        }

        [HttpGet("login/microsoft")]
        [AllowAnonymous]
        public IActionResult LoginMicrosoft([FromQuery] string? email)
        {
            string clientId = _config["AzureAD:ClientId"] ?? "";
            // With no configured tenant, the "common" endpoint is used, which accepts work, school
            // and personal Microsoft accounts.
            string tenantId = _config["AzureAD:TenantId"] ?? "common";

            if (string.IsNullOrEmpty(clientId))
            {
                return BadRequest("El ClientID de Azure AD no está configurado en appsettings.json bajo AzureAD:ClientId");
            }

            // URL del Callback (Azure requiere que coincida esto)
            string redirectUri = $"{Request.Scheme}://{Request.Host}/api/oauth/callback";
            // The state value is the requested address as UTF-8 bytes in Base64 (for example "ab"
            // becomes "YWI="), so MicrosoftCallback can decode it back.
            var stateBytes = Encoding.UTF8.GetBytes(email ?? "");
            string state = Convert.ToBase64String(stateBytes);

            // offline_access is what makes the token response contain the refresh_token that the
            // callback requires; the two outlook.office.com scopes give the token access to the
            // mailbox over IMAP and SMTP.
            string scopes = "openid profile email offline_access https://outlook.office.com/IMAP.AccessAsUser.All https://outlook.office.com/SMTP.Send";

            // The redirect URI, scope list and state are escaped with EscapeDataString, so the
            // spaces between scopes become %20 and Base64 '+', '/' and '=' survive the query
            // string.
            string authUrl = $"https://login.microsoftonline.com/{tenantId}/oauth2/v2.0/authorize" +
                             $"?client_id={clientId}&response_type=code" +
                             $"&redirect_uri={Uri.EscapeDataString(redirectUri)}&response_mode=query" +
                             $"&scope={Uri.EscapeDataString(scopes)}&state={Uri.EscapeDataString(state)}";

            return Redirect(authUrl);
        }

        [HttpGet("callback")]
        [AllowAnonymous]
        public async Task<IActionResult> MicrosoftCallback([FromQuery] string code, [FromQuery] string state, [FromQuery] string error)
        {
            // The provider reports a denied or failed consent through the error parameter instead
            // of a code, so this is checked before code and state.
            if (!string.IsNullOrEmpty(error))
            {
                return Content($"Error de Autorización: {error}");
            }
            if (string.IsNullOrEmpty(code) || string.IsNullOrEmpty(state))
            {
                return BadRequest("Parámetros inválidos desde OAuth provider.");
            }

            string email;
            try
            {
                // This reverses the encoding in LoginMicrosoft; a state that is not valid Base64
                // throws FormatException, which becomes a bad request.
                email = Encoding.UTF8.GetString(Convert.FromBase64String(state));
            }
            catch
            {
                return BadRequest("Estado inválido.");
            }

            string clientId = _config["AzureAD:ClientId"] ?? "";
            string clientSecret = _config["AzureAD:ClientSecret"] ?? "";
            string tenantId = _config["AzureAD:TenantId"] ?? "common";
            // The token endpoint accepts the code only if redirect_uri matches the one sent in the
            // authorize request, so it is rebuilt the same way from the current scheme and host.
            string redirectUri = $"{Request.Scheme}://{Request.Host}/api/oauth/callback";

            using var client = new HttpClient();
            var body = new Dictionary<string, string>
            {
                { "client_id", clientId },
                { "client_secret", clientSecret },
                { "code", code },
                { "redirect_uri", redirectUri },
                { "grant_type", "authorization_code" }
            };

            // The code is redeemed with a form-encoded POST to the same tenant's v2.0 token
            // endpoint used for the authorize request.
            var req = new HttpRequestMessage(HttpMethod.Post, $"https://login.microsoftonline.com/{tenantId}/oauth2/v2.0/token")
            {
                Content = new FormUrlEncodedContent(body)
            };

            var res = await client.SendAsync(req);
            var jsonString = await res.Content.ReadAsStringAsync();

            // On failure, the provider's raw response body is returned as the page content.
            if (!res.IsSuccessStatusCode)
            {
                return Content($"Error negociando token: {jsonString}");
            }

            using var doc = JsonDocument.Parse(jsonString);
            // Only the refresh token is stored; the access token in this response is not kept.
            if (!doc.RootElement.TryGetProperty("refresh_token", out var rtElement))
            {
                return Content("Error crítico: Microsoft no retornó el refresh_token. Asegúrate de pedir offline_access.");
            }
            
            // A JSON null refresh_token yields an empty string, which is still encrypted and
            // stored below.
            string refreshToken = rtElement.GetString() ?? "";

            // Identidad de la cuenta que realmente inició sesión en Microsoft
            var identities = GetIdTokenIdentities(doc.RootElement.TryGetProperty("id_token", out var idElement) && idElement.ValueKind == JsonValueKind.String ? idElement.GetString() : null);
            // An empty list means the response had no string id_token or its payload could not be
            // decoded, so the signed-in account cannot be matched.
            if (identities.Count == 0)
            {
                return Content("Error: Microsoft no retornó la identidad de la cuenta autenticada.");
            }
            if (string.IsNullOrEmpty(email))
            {
                email = identities[0];
            }
            else if (!identities.Exists(i => string.Equals(i, email, StringComparison.OrdinalIgnoreCase)))
            {
                return Content("Error: el correo indicado no coincide con la cuenta de Microsoft autenticada.");
            }

            // Guardar en la DB
            using var db = new SqlConnection(_connectionString);

            // 1. Asegurar Schema
            await db.ExecuteAsync(@"
                IF NOT EXISTS(SELECT 1 FROM sys.columns WHERE Name = N'OAuthProvider' AND Object_ID = Object_ID(N'dbo.ECP_EmailAccounts'))
                    ALTER TABLE ECP_EmailAccounts ADD OAuthProvider varchar(50) NULL;
                
                IF NOT EXISTS(SELECT 1 FROM sys.columns WHERE Name = N'OAuthRefreshToken' AND Object_ID = Object_ID(N'dbo.ECP_EmailAccounts'))
                    ALTER TABLE ECP_EmailAccounts ADD OAuthRefreshToken varchar(MAX) NULL;
                ELSE
                    ALTER TABLE ECP_EmailAccounts ALTER COLUMN OAuthRefreshToken varchar(MAX) NULL;

                IF NOT EXISTS(SELECT 1 FROM sys.columns WHERE Name = N'TenantId' AND Object_ID = Object_ID(N'dbo.ECP_EmailAccounts'))
                    ALTER TABLE ECP_EmailAccounts ADD TenantId varchar(100) NULL;
            ");

            // 2. Upsert
            string encRefresh = SecureConfigService.Encrypt(refreshToken);
            // The row count for the address decides between updating the existing account and
            // inserting a new one.
            var exists = await db.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM ECP_EmailAccounts WHERE EmailAddress = @email", new { email });
            
            if (exists > 0)
            {
                // Server settings are overwritten with the Office 365 hosts (IMAP 993 with SSL,
                // SMTP 587) and the account is reactivated; DisplayName and EncryptedPassword are
                // left as they were.
                await db.ExecuteAsync(@"
                    UPDATE ECP_EmailAccounts 
                    SET OAuthProvider = 'Microsoft', 
                        OAuthRefreshToken = @rt,
                        ImapServer = 'outlook.office365.com',
                        ImapPort = 993,
                        ImapUseSsl = 1,
                        SmtpServer = 'smtp.office365.com',
                        SmtpPort = 587,
                        SmtpUseSsl = 1,
                        IsActive = 1
                    WHERE EmailAddress = @email", new { rt = encRefresh, email = email });
            }
            else
            {
                // A new row uses the address as its display name and an empty EncryptedPassword,
                // since the stored refresh token takes the password's place.
                await db.ExecuteAsync(@"
                    INSERT INTO ECP_EmailAccounts 
                    (EmailAddress, DisplayName, ImapServer, ImapPort, ImapUseSsl, SmtpServer, SmtpPort, SmtpUseSsl, EncryptedPassword, OAuthProvider, OAuthRefreshToken, IsActive)
                    VALUES 
                    (@email, @email, 'outlook.office365.com', 993, 1, 'smtp.office365.com', 587, 1, '', 'Microsoft', @rt, 1)", new { email = email, rt = encRefresh });
            }

            // The reply is an HTML page that shows a confirmation alert and then tries to close
            // the popup window that started the flow.
            return Content("<html><script>alert('Buzón enlazado correctamente con Azure AD. Ya puedes cerrar esta ventana.'); window.close();</script></html>", "text/html");
        }

        /// <summary>
        /// Decodes the middle, payload segment of a JWT and collects the string values of the
        /// email, preferred_username and upn claims in that order. Missing, non-string or empty
        /// claims are skipped and repeated values are kept. A null token, fewer than two segments,
        /// bad Base64 or invalid JSON all give an empty list instead of an exception.
        /// </summary>
        private static List<string> GetIdTokenIdentities(string? idToken)
        {
            var result = new List<string>();
            var parts = (idToken ?? "").Split('.');
            if (parts.Length < 2) return result;
            try
            {
                // JWT segments use the base64url alphabet, so '-' and '_' are mapped back to '+'
                // and '/' before standard Base64 decoding.
                string payload = parts[1].Replace('-', '+').Replace('_', '/');
                // Padding is restored to a multiple of four: a 10-character payload gets (4 - 2) %
                // 4 = 2 '=' and a 12-character one gets none. A length of 9 would get three, which
                // FromBase64String rejects, and the catch below turns that into an empty list.
                payload = payload.PadRight(payload.Length + (4 - payload.Length % 4) % 4, '=');
                using var claims = JsonDocument.Parse(Convert.FromBase64String(payload));
                foreach (var name in new[] { "email", "preferred_username", "upn" })
                {
                    if (claims.RootElement.TryGetProperty(name, out var value) && value.ValueKind == JsonValueKind.String && !string.IsNullOrEmpty(value.GetString()))
                        result.Add(value.GetString()!);
                }
            }
            catch (FormatException) { }
            catch (JsonException) { }
            return result;
        }

        [HttpGet("debug")]
        public async Task<IActionResult> DebugDB()
        {
            using var db = new SqlConnection(_connectionString);
            // Only a HasToken bit is returned instead of the token itself. The query reads
            // ECP_EmailAccounts alone, so Google accounts stored in SmtpEmailAccounts do not
            // appear.
            var data = await db.QueryAsync<dynamic>("SELECT EmailAddress, OAuthProvider, CAST(CASE WHEN OAuthRefreshToken IS NULL THEN 0 ELSE 1 END AS BIT) as HasToken FROM ECP_EmailAccounts");
            return Ok(data);
        }

        // ---------------------------------------------------------------------
        // Google (Gmail) OAuth 2.0
        // ---------------------------------------------------------------------
        [HttpGet("login/google")]
        [AllowAnonymous]
        public IActionResult LoginGoogle([FromQuery] string? email)
        {
            // Only the client id is needed to build the consent URL; the secret is read in
            // GoogleCallback.
            string clientId = _config["GoogleOAuth:ClientId"] ?? "";
            if (string.IsNullOrEmpty(clientId))
            {
                return BadRequest("GoogleOAuth:ClientId no está configurado en appsettings.json. Crea credenciales en https://console.cloud.google.com/apis/credentials");
            }

            string redirectUri = $"{Request.Scheme}://{Request.Host}/api/oauth/google/callback";
            string state = Convert.ToBase64String(Encoding.UTF8.GetBytes(email ?? ""));
            string scopes = "https://mail.google.com/ openid email profile";

            // access_type=offline with prompt=consent makes Google issue a refresh token even to a
            // user who granted access before. login_hint is added only when an address was given,
            // so that account is preselected.
            string authUrl = "https://accounts.google.com/o/oauth2/v2/auth" +
                             $"?client_id={Uri.EscapeDataString(clientId)}" +
                             "&response_type=code" +
                             $"&redirect_uri={Uri.EscapeDataString(redirectUri)}" +
                             $"&scope={Uri.EscapeDataString(scopes)}" +
                             "&access_type=offline" +
                             "&prompt=consent" +
                             (string.IsNullOrEmpty(email) ? "" : $"&login_hint={Uri.EscapeDataString(email)}") +
                             $"&state={Uri.EscapeDataString(state)}";

            return Redirect(authUrl);
        }

        [HttpGet("google/callback")]
        [AllowAnonymous]
        public async Task<IActionResult> GoogleCallback([FromQuery] string code, [FromQuery] string state, [FromQuery] string error)
        {
            if (!string.IsNullOrEmpty(error))
            {
                // The provider's error text is HTML-encoded before it is placed in the page.
                return Content($"<html><body><h3>Error de autorización con Google: {System.Net.WebUtility.HtmlEncode(error)}</h3><p>Cierra esta ventana e inténtalo de nuevo.</p></body></html>", "text/html");
            }
            // Unlike the Microsoft callback, state is neither required nor read here; the mailbox
            // address comes from Google's userinfo response instead.
            if (string.IsNullOrEmpty(code))
                return BadRequest("Faltó el código de autorización de Google.");

            string clientId = _config["GoogleOAuth:ClientId"] ?? "";
            // The Google client secret is stored encrypted and decrypted here, while the Azure
            // secret in MicrosoftCallback is read as stored.
            string clientSecret = SecureConfigService.Decrypt(_config["GoogleOAuth:ClientSecret"] ?? "");
            string redirectUri = $"{Request.Scheme}://{Request.Host}/api/oauth/google/callback";

            using var client = new HttpClient();
            var body = new Dictionary<string, string>
            {
                { "code", code },
                { "client_id", clientId },
                { "client_secret", clientSecret },
                { "redirect_uri", redirectUri },
                { "grant_type", "authorization_code" }
            };

            // The code is exchanged at Google's token endpoint with the same redirect URI that
            // LoginGoogle sent.
            var res = await client.PostAsync("https://oauth2.googleapis.com/token", new FormUrlEncodedContent(body));
            var jsonString = await res.Content.ReadAsStringAsync();

            if (!res.IsSuccessStatusCode)
            {
                return Content($"<html><body><h3>Error negociando token con Google</h3><pre>{System.Net.WebUtility.HtmlEncode(jsonString)}</pre></body></html>", "text/html");
            }

            using var doc = JsonDocument.Parse(jsonString);
            // Google includes refresh_token only when the user grants offline access; that is why
            // the message asks the user to revoke access and try again.
            if (!doc.RootElement.TryGetProperty("refresh_token", out var rtElement))
            {
                return Content("<html><body><h3>Google no devolvió refresh_token</h3><p>Revoca el acceso en https://myaccount.google.com/permissions e intenta de nuevo (debe pedirse access_type=offline + prompt=consent).</p></body></html>", "text/html");
            }
            string refreshToken = rtElement.GetString() ?? "";

            // Obtener el correo del usuario (scope openid email)
            string access = doc.RootElement.TryGetProperty("access_token", out var atEl) ? (atEl.GetString() ?? "") : "";
            // userEmail stays empty if there is no access token, the userinfo call fails or it
            // returns no email, and each of those cases ends at the check below.
            string userEmail = "";
            if (!string.IsNullOrEmpty(access))
            {
                using var userReq = new HttpRequestMessage(HttpMethod.Get, "https://openidconnect.googleapis.com/v1/userinfo");
                userReq.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", access);
                // The userinfo call reuses the HttpClient from the token exchange, authenticated
                // with the new access token as a Bearer header.
                var userRes = await client.SendAsync(userReq);
                if (userRes.IsSuccessStatusCode)
                {
                    using var userDoc = JsonDocument.Parse(await userRes.Content.ReadAsStringAsync());
                    if (userDoc.RootElement.TryGetProperty("email", out var emEl))
                        userEmail = emEl.GetString() ?? "";
                }
            }
            if (string.IsNullOrEmpty(userEmail))
                return Content("<html><body><h3>No se pudo determinar el correo autenticado.</h3></body></html>", "text/html");

            // Guardar / actualizar cuenta
            string encRefresh = SecureConfigService.Encrypt(refreshToken);
            using var db = new SqlConnection(_connectionString);

            // Asegurar columnas OAuth y flags SSL si la tabla existe
            await db.ExecuteAsync(@"
                IF OBJECT_ID('dbo.SmtpEmailAccounts','U') IS NOT NULL
                BEGIN
                    IF NOT EXISTS (SELECT 1 FROM sys.columns WHERE Name=N'OAuthProvider' AND Object_ID=Object_ID(N'dbo.SmtpEmailAccounts'))
                        ALTER TABLE dbo.SmtpEmailAccounts ADD OAuthProvider NVARCHAR(50) NULL;
                    IF NOT EXISTS (SELECT 1 FROM sys.columns WHERE Name=N'OAuthRefreshToken' AND Object_ID=Object_ID(N'dbo.SmtpEmailAccounts'))
                        ALTER TABLE dbo.SmtpEmailAccounts ADD OAuthRefreshToken NVARCHAR(MAX) NULL;
                    IF NOT EXISTS (SELECT 1 FROM sys.columns WHERE Name=N'ImapUseSsl' AND Object_ID=Object_ID(N'dbo.SmtpEmailAccounts'))
                        ALTER TABLE dbo.SmtpEmailAccounts ADD ImapUseSsl BIT NOT NULL CONSTRAINT DF_SmtpEmailAccounts_ImapUseSsl DEFAULT(1);
                    IF NOT EXISTS (SELECT 1 FROM sys.columns WHERE Name=N'SmtpUseSsl' AND Object_ID=Object_ID(N'dbo.SmtpEmailAccounts'))
                        ALTER TABLE dbo.SmtpEmailAccounts ADD SmtpUseSsl BIT NOT NULL CONSTRAINT DF_SmtpEmailAccounts_SmtpUseSsl DEFAULT(1);
                END
            ");

            // The column checks above run only when dbo.SmtpEmailAccounts exists; this count and
            // the write that follows query that table directly.
            var existsCount = await db.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM dbo.SmtpEmailAccounts WHERE EmailAddress = @email", new { email = userEmail });
            if (existsCount > 0)
            {
                // Writes Gmail's hosts (IMAP 993, SMTP 587), sets the shared UseSSL flag and
                // stamps UpdatedAt in UTC. The ImapUseSsl and SmtpUseSsl columns are not written,
                // so they keep their stored or default value of 1.
                await db.ExecuteAsync(@"
                    UPDATE dbo.SmtpEmailAccounts SET
                        OAuthProvider = 'Google',
                        OAuthRefreshToken = @rt,
                        ImapServer = 'imap.gmail.com',
                        ImapPort = 993,
                        SmtpServer = 'smtp.gmail.com',
                        SmtpPort = 587,
                        UseSSL = 1,
                        IsActive = 1,
                        UpdatedAt = SYSUTCDATETIME()
                    WHERE EmailAddress = @email",
                    new { rt = encRefresh, email = userEmail });
            }
            else
            {
                // The new row uses the authenticated address as its display name and an empty
                // EncryptedPassword; ImapUseSsl and SmtpUseSsl take their column default of 1.
                await db.ExecuteAsync(@"
                    INSERT INTO dbo.SmtpEmailAccounts
                        (EmailAddress, DisplayName, ImapServer, ImapPort, SmtpServer, SmtpPort, EncryptedPassword, UseSSL, IsActive, OAuthProvider, OAuthRefreshToken)
                    VALUES
                        (@email, @email, 'imap.gmail.com', 993, 'smtp.gmail.com', 587, '', 1, 1, 'Google', @rt)",
                    new { email = userEmail, rt = encRefresh });
            }

            // The success page HTML-encodes the address it shows and closes its window after 1.5
            // seconds.
            return Content($"<html><body style='font-family:Segoe UI,Arial;text-align:center;padding:40px;background:#f8f9fa'>" +
                           "<h2 style='color:#198754'>✓ Gmail conectado</h2>" +
                           $"<p>Cuenta <b>{System.Net.WebUtility.HtmlEncode(userEmail)}</b> enlazada correctamente vía OAuth 2.0.</p>" +
                           "<p>Ya puedes cerrar esta ventana.</p>" +
                           "<script>setTimeout(()=>window.close(), 1500);</script></body></html>", "text/html");
        }
    }
}
