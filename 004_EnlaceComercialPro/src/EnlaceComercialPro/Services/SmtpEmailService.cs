/*
 * Sends mail over SMTP with MailKit, choosing between stored accounts read from the
 * SmtpEmailAccounts table, the SmtpSystem configuration section and an optional ISystemMailRelay.
 * EnviarConCuentaOSistemaAsync is the routing entry point: it picks an account and hands off to
 * SendEmailAsync, and when that is absent or fails it falls back to EnviarComoSistemaAsync and
 * then to the relay. Commercial mail stops after the account attempt. SendEmailAsync logs in with
 * a password or with an OAuth2 access token, which it gets by exchanging a stored refresh token at
 * Google's or Microsoft's token endpoint. Both SMTP paths build the MIME message the same way,
 * adding one-click unsubscribe headers and skipping empty attachments, while
 * TestImapConnectionAsync checks inbox credentials and reports errors instead of throwing.
 */
using Microsoft.Data.SqlClient;
using Dapper;
using MailKit.Net.Smtp;
using MailKit.Security;
using MimeKit;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Models;
using System.Security.Claims;

namespace EnlaceComercialPro.Services
{
    /// <summary>
    /// Keeps no state between calls beyond the injected configuration, logger and relay; every send
    /// opens and closes its own SMTP connection and rereads accounts from the database.
    /// </summary>
    public partial class SmtpEmailService
    {
        private readonly Microsoft.Extensions.Logging.ILogger<SmtpEmailService> _logger;
        private readonly Microsoft.Extensions.Configuration.IConfiguration _configuration;
        /// <summary>
        /// May be null because the constructor defaults it, in which case the last fallback of the
        /// router is skipped and it returns false.
        /// </summary>
        private readonly ISystemMailRelay _systemMailRelay;

        // Conexión a la base donde viven las cuentas de correo (SmtpEmailAccounts).
        private string _connectionString => _configuration.GetConnectionString("Enlace360Db");

        public SmtpEmailService(
            Microsoft.Extensions.Configuration.IConfiguration configuration,
            Microsoft.Extensions.Logging.ILogger<SmtpEmailService> logger,
            ICompanyContext companyContext,
            ISystemMailRelay relay = null)
        {
            _logger = logger;
            _configuration = configuration;
            _systemMailRelay = relay;
        }

        /// <summary>
        /// Sends through the SmtpSystem configuration section. Returns false without connecting
        /// when host, username or password is blank, which lets the router move on to the relay.
        /// Connection, authentication and send errors are not caught here and propagate to the
        /// caller.
        /// </summary>
        public async Task<bool> EnviarComoSistemaAsync(string toEmail, string subject, string htmlBody, string textBody = null, List<(byte[] Bytes, string FileName, string ContentType)> attachments = null, string listUnsubscribeUrl = null)
        {
            var host = _configuration["SmtpSystem:Host"] ?? "";
            var username = _configuration["SmtpSystem:Username"] ?? "";
            var encryptedPassword = _configuration["SmtpSystem:Password"] ?? "";
            if (string.IsNullOrWhiteSpace(host) || string.IsNullOrWhiteSpace(username) || string.IsNullOrWhiteSpace(encryptedPassword))
            {
                return false;
            }

            // A missing or non-numeric Port falls back to 587.
            var intPort = int.TryParse(_configuration["SmtpSystem:Port"], out var p) ? p : 587;
            // UseSsl counts as on unless the setting is exactly "false" in any letter case, so a
            // missing setting also counts as on.
            var useSsl = _configuration["SmtpSystem:UseSsl"]?.ToLower() != "false";

            // FromEmail defaults to the login username, and FromName to "Enlace", when unset.
            var fromEmail = _configuration["SmtpSystem:FromEmail"] ?? "";
            if (string.IsNullOrWhiteSpace(fromEmail)) fromEmail = username;
            var fromName = _configuration["SmtpSystem:FromName"] ?? "Enlace";

            // The configured password may be stored encrypted or plain; SecureConfigService.IsEncrypted
            // decides whether it is decrypted.
            var decryptedPassword = SecureConfigService.IsEncrypted(encryptedPassword) ? SecureConfigService.Decrypt(encryptedPassword) : encryptedPassword;

            var message = new MimeMessage();
            message.From.Add(new MailboxAddress(fromName, fromEmail));
            message.To.Add(MailboxAddress.Parse(toEmail));
            message.Subject = subject;
            AddListUnsubscribeHeaders(message, listUnsubscribeUrl);

            var builder = new BodyBuilder { HtmlBody = htmlBody };
            // An empty text body leaves the message with only the HTML part.
            if (!string.IsNullOrEmpty(textBody)) builder.TextBody = textBody;

            if (attachments != null)
            {
                foreach (var (Bytes, FileName, ContentType) in attachments)
                {
                    // Attachments with null or empty bytes or no file name are dropped silently,
                    // and a missing content type becomes application/octet-stream.
                    if (Bytes != null && Bytes.Length > 0 && !string.IsNullOrEmpty(FileName))
                    {
                        builder.Attachments.Add(FileName, Bytes, MimeKit.ContentType.Parse(string.IsNullOrEmpty(ContentType) ? "application/octet-stream" : ContentType));
                    }
                }
            }

            message.Body = builder.ToMessageBody();

            // The client is disposed when the method exits, whether or not sending succeeded.
            using var client = new SmtpClient();
            await client.ConnectAsync(host, intPort, useSsl ? SecureSocketOptions.StartTls : SecureSocketOptions.Auto);
            await client.AuthenticateAsync(username, decryptedPassword);
            await client.SendAsync(message);
            await client.DisconnectAsync(true);

            _logger.LogInformation("Correo enviado a {Email} vía Servidor SMTP Integrado ({Host})", toEmail, host);
            return true;
        }

        /// <summary>
        /// Routes one message and returns true on the first route that succeeds. A null or 0
        /// accountId means no account was chosen, so one is picked from GetAccountsAsync in the
        /// order the query returns rows. When comercial or soloCuentaEmpresa is set, only company
        /// accounts (UsuarioId null) qualify.
        /// </summary>
        public async Task<bool> EnviarConCuentaOSistemaAsync(int? accountId, string toEmail, string subject, string htmlBody, string textBody = null, List<(byte[] Bytes, string FileName, string ContentType)> attachments = null, string listUnsubscribeUrl = null, bool comercial = false, bool soloCuentaEmpresa = false)
        {
            int selectedId = accountId.GetValueOrDefault();

            if (selectedId == 0)
            {
                var accounts = await GetAccountsAsync();
                SmtpEmailAccount primary;

                // Solo la cuenta de la empresa (UsuarioId=null).
                if ((comercial || soloCuentaEmpresa))
                {
                    primary = accounts.FirstOrDefault(a => a.IsActive && a.UsuarioId == null);
                }
                else
                {
                    // Buscamos cualquier cuenta primaria disponible
                    primary = accounts.FirstOrDefault(a => a.IsActive);
                }
                // No matching account leaves selectedId at 0, which skips the account attempt
                // below.
                selectedId = primary?.AccountId ?? 0;
            }

            // Si tenemos cuenta válida priorizamos esa
            if (selectedId != 0)
            {
                // Any failure with the account, including an unknown id, is logged and turned into
                // a fallback rather than an error. textBody goes in as empty when null, so
                // SendEmailAsync builds HTML from it only if htmlBody is also empty.
                try { await SendEmailAsync(selectedId, toEmail, subject, textBody ?? "", htmlBody ?? "", attachments, listUnsubscribeUrl); return true; }
                catch (Exception ex) { _logger.LogWarning(ex, "Fallo envío con SmtpEmailAccount ID {Id} hacia {Email}", selectedId, toEmail); }
            }

            // Commercial mail never reaches the system server or relay. For example, with
            // comercial=true, accountId=null and only personal accounts active, primary is null,
            // selectedId stays 0, and the method returns false here.
            if (comercial)
            {
                _logger.LogWarning("Correo comercial a {Email} no enviado: la cuenta de la empresa no está configurada o activa.", toEmail);
                return false;
            }

            // Envíos internos/cuenta personal vía el SMTP del sistema EC.
            var ok = await EnviarComoSistemaAsync(toEmail, subject, htmlBody ?? "", textBody, attachments, listUnsubscribeUrl);
            if (ok) return true;

            // Si el SMTP interno no está configurado, intentamos el relay del sistema.
            if (_systemMailRelay != null)
            {
                // The relay receives only recipient, subject and bodies, so attachments and the
                // unsubscribe URL are not passed along on this route.
                return await _systemMailRelay.EnviarCorreoAsync(toEmail, subject, htmlBody ?? "", textBody);
            }
            return false;
        }

        /// <summary>
        /// Añade las cabeceras List-Unsubscribe / List-Unsubscribe-Post (RFC 8058) para la baja con un clic.
        /// Si la URL está vacía no hace nada.
        /// </summary>
        private static void AddListUnsubscribeHeaders(MimeMessage message, string listUnsubscribeUrl)
        {
            if (string.IsNullOrEmpty(listUnsubscribeUrl))
            {
                return;
            }
            // The URL is wrapped in angle brackets as the header format requires, and the Post
            // header lets mail clients unsubscribe with a POST instead of opening the page.
            message.Headers.Add("List-Unsubscribe", "<" + listUnsubscribeUrl + ">");
            message.Headers.Add("List-Unsubscribe-Post", "List-Unsubscribe=One-Click");
        }

        /// <summary>
        /// Reads accounts with Dapper, which maps columns to SmtpEmailAccount properties by name.
        /// With no usuarioId every account is returned, company and personal alike; with a
        /// usuarioId, only that user's rows. An empty connection string yields an empty list
        /// instead of an error, which sends the router straight to its fallbacks.
        /// </summary>
        public async Task<List<SmtpEmailAccount>> GetAccountsAsync(int? usuarioId = null)
        {
            if (string.IsNullOrEmpty(_connectionString)) return new List<SmtpEmailAccount>();
            using var conn = new SqlConnection(_connectionString);
            
            string sql = "SELECT * FROM SmtpEmailAccounts ";
            if (usuarioId.HasValue)
                sql += " WHERE UsuarioId = @UsuarioId ";
            
            return (await conn.QueryAsync<SmtpEmailAccount>(sql, new { UsuarioId = usuarioId })).ToList();
        }

        /// <summary>
        /// Always decrypts, with no plain-text check like the system path has, so stored passwords,
        /// refresh tokens and configured OAuth client secrets all pass through
        /// SecureConfigService.Decrypt.
        /// </summary>
        private string DecryptPassword(string encPass)
        {
            return SecureConfigService.Decrypt(encPass);
        }

        /// <summary>
        /// Prueba conectar/autenticar un buzón por IMAP. Devuelve (ok, mensaje de error).
        /// </summary>
        public async Task<(bool Ok, string Error)> TestImapConnectionAsync(SmtpEmailAccount acc, string plainPassword)
        {
            // Uses the plain password it is given, not acc.EncryptedPassword. Errors never
            // propagate: any exception becomes a warning and (false, message), and success returns
            // an empty error string.
            try
            {
                using var client = new MailKit.Net.Imap.ImapClient();
                // When ImapUseSsl is off, MailKit's Auto option chooses the encryption mode from
                // the port.
                await client.ConnectAsync(acc.ImapServer, acc.ImapPort, acc.ImapUseSsl ? MailKit.Security.SecureSocketOptions.SslOnConnect : MailKit.Security.SecureSocketOptions.Auto);
                await client.AuthenticateAsync(acc.EmailAddress, plainPassword);
                await client.DisconnectAsync(true);
                return (true, "");
            }
            catch (Exception ex)
            {
                _logger.LogWarning("IMAP test falló para " + acc.EmailAddress + ": " + ex.Message);
                return (false, ex.Message);
            }
        }

        /// <summary>
        /// Sends with one stored account and throws on every failure, which the router relies on to
        /// fall back. It loads all accounts and filters by id in memory, so an unknown id throws
        /// "Cuenta no encontrada."
        /// </summary>
        public async Task SendEmailAsync(int accountId, string toEmail, string subject, string textBody, string htmlBody = "", List<(byte[] Bytes, string FileName, string ContentType)> attachments = null, string listUnsubscribeUrl = null)
        {
            var accounts = await GetAccountsAsync();
            var acc = accounts.FirstOrDefault(a => a.AccountId == accountId);
            if (acc == null) throw new Exception("Cuenta no encontrada.");

            var message = new MimeMessage();
            // The sender display name falls back to "EC" when the account has none.
            message.From.Add(new MailboxAddress(string.IsNullOrEmpty(acc.DisplayName) ? "EC" : acc.DisplayName, acc.EmailAddress));
            message.To.Add(MailboxAddress.Parse(toEmail));
            message.Subject = subject;
            SmtpEmailService.AddListUnsubscribeHeaders(message, listUnsubscribeUrl);

            var builder = new BodyBuilder { TextBody = textBody };
            // Encoding happens before the replacement so the inserted <br/> tags stay markup; for
            // example, a text body of "a<b\nc" becomes "a&lt;b<br/>c".
            if (string.IsNullOrEmpty(htmlBody))
            {
                // Convertimos los saltos de línea del texto plano a <br>, si no el correo se ve todo
                // junto en una sola línea y resulta poco profesional.
                htmlBody = System.Net.WebUtility.HtmlEncode(textBody ?? "").Replace("\n", "<br/>");
            }
            builder.HtmlBody = htmlBody;

            if (attachments != null && attachments.Count > 0)
            {
                foreach (var (Bytes, FileName, ContentType) in attachments)
                {
                    if (Bytes != null && Bytes.Length > 0 && !string.IsNullOrEmpty(FileName))
                    {
                        string contentType = string.IsNullOrEmpty(ContentType) ? "application/octet-stream" : ContentType;
                        builder.Attachments.Add(FileName, Bytes, MimeKit.ContentType.Parse(contentType));
                    }
                }
            }

            message.Body = builder.ToMessageBody();

            // The password is decrypted for every account, OAuth accounts included, before the
            // connection opens.
            var decryptedPassword = DecryptPassword(acc.EncryptedPassword);

            using var client = new SmtpClient();
            await client.ConnectAsync(acc.SmtpServer, acc.SmtpPort, acc.SmtpUseSsl ? SecureSocketOptions.StartTls : SecureSocketOptions.Auto);

            // OAuth is used only when the provider is exactly "Google" or "Microsoft"
            // (case-sensitive) and a refresh token is stored. Otherwise a non-blank password is
            // used to log in, and with neither the message is sent without authenticating.
            if (acc.OAuthProvider == "Google" && !string.IsNullOrEmpty(acc.OAuthRefreshToken))
            {
                var accessToken = await GetGoogleAccessTokenAsync(acc.OAuthRefreshToken);
                await client.AuthenticateAsync(new MailKit.Security.SaslMechanismOAuth2(acc.EmailAddress, accessToken));
            }
            else if (acc.OAuthProvider == "Microsoft" && !string.IsNullOrEmpty(acc.OAuthRefreshToken))
            {
                var accessToken = await GetMicrosoftAccessTokenAsync(acc.OAuthRefreshToken);
                await client.AuthenticateAsync(new MailKit.Security.SaslMechanismOAuth2(acc.EmailAddress, accessToken));
            }
            else if (!string.IsNullOrWhiteSpace(decryptedPassword))
            {
                await client.AuthenticateAsync(acc.EmailAddress, decryptedPassword);
            }

            await client.SendAsync(message);
            await client.DisconnectAsync(true);
        }

        /// <summary>
        /// Exchanges the stored refresh token for an access token at Google's OAuth2 token endpoint
        /// on every send, with no caching. The client id and secret come from configuration, with
        /// the secret decrypted first, and if either is missing it throws before any request. A
        /// non-success status throws with the response body, and a success response without
        /// access_token makes GetProperty throw.
        /// </summary>
        private async Task<string> GetGoogleAccessTokenAsync(string encryptedRefreshToken)
        {
            var refreshToken = DecryptPassword(encryptedRefreshToken);
            var clientId = _configuration["Authentication:Google:ClientId"] ?? "";
            var clientSecret = DecryptPassword(_configuration["Authentication:Google:ClientSecret"] ?? "");

            if (string.IsNullOrEmpty(clientId) || string.IsNullOrEmpty(clientSecret))
            {
                throw new Exception("Configuración de Google no encontrada");
            }

            using var http = new System.Net.Http.HttpClient();
            var values = new Dictionary<string, string>
            {
                { "client_id", clientId },
                { "client_secret", clientSecret },
                { "refresh_token", refreshToken },
                { "grant_type", "refresh_token" }
            };

            var response = await http.PostAsync("https://oauth2.googleapis.com/token", new System.Net.Http.FormUrlEncodedContent(values));
            var responseContent = await response.Content.ReadAsStringAsync();

            if (!response.IsSuccessStatusCode)
            {
                throw new Exception($"Error al obtener Access Token de Google: {responseContent}");
            }

            using var doc = System.Text.Json.JsonDocument.Parse(responseContent);
            return doc.RootElement.GetProperty("access_token").GetString() ?? "";
        }

        /// <summary>
        /// Makes the same refresh-token exchange against the Microsoft identity platform v2.0
        /// endpoint for the configured tenant. Unlike the Google path, it sends the request without
        /// checking for a missing client id or secret, so any rejection surfaces as the thrown
        /// response body.
        /// </summary>
        private async Task<string> GetMicrosoftAccessTokenAsync(string encryptedRefreshToken)
        {
            var refreshToken = DecryptPassword(encryptedRefreshToken);
            var clientId = _configuration["Authentication:Microsoft:ClientId"] ?? "";
            var clientSecret = DecryptPassword(_configuration["Authentication:Microsoft:ClientSecret"] ?? "");
            var tenantId = _configuration["Authentication:Microsoft:TenantId"] ?? "00000000-0000-0000-0000-000000000000";

            using var http = new System.Net.Http.HttpClient();
            var values = new Dictionary<string, string>
            {
                { "client_id", clientId },
                { "client_secret", clientSecret },
                { "refresh_token", refreshToken },
                { "grant_type", "refresh_token" }
            };

            var request = new System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Post, $"https://login.microsoftonline.com/{tenantId}/oauth2/v2.0/token")
            {
                Content = new System.Net.Http.FormUrlEncodedContent(values)
            };

            var response = await http.SendAsync(request);
            var responseContent = await response.Content.ReadAsStringAsync();

            if (!response.IsSuccessStatusCode)
            {
                throw new Exception($"Error al obtener Access Token de Microsoft: {responseContent}");
            }

            using var doc = System.Text.Json.JsonDocument.Parse(responseContent);
            return doc.RootElement.GetProperty("access_token").GetString() ?? "";
        }
    }
}
