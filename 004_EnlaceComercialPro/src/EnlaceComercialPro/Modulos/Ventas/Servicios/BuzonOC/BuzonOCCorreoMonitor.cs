/*
 * Polls purchase-order inboxes for every tenant database on a fixed interval and runs RevisarAsync
 * against each usable connection string. ProcesarAsync handles one message: it builds a dedup key,
 * skips keys already stored in dbo.BuzonOCEntrante, and ignores automated, self-sent or
 * attachment-less mail (and, optionally, mail from senders who are not known customers). It passes
 * each XML attachment to BuzonOCService, optionally sends a receipt, and always finishes by
 * inserting one row for the message. MarcarComoLeidoAsync inserts a bounce row using the same key
 * rules. ProbarAsync is a standalone connection test that needs no instance.
 */
using EnlaceComercialPro.Helpers;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Services;

using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;

using MimeKit;

using MailKit;
using MailKit.Net.Imap;
using MailKit.Net.Smtp;
using MailKit.Search;
using MailKit.Security;

using Dapper;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    /// <summary>
    /// Monitor de buzones "dedicados" del panel del cliente (/buzon-oc): lee cada
    /// buzón por IMAP y entrega los XML recibidos al servicio de recepción.
    /// </summary>
    public sealed partial class BuzonOCCorreoMonitor : BackgroundService
    {
        /// <summary>
        /// Root provider; a new scope is created on each polling pass so scoped services such as
        /// ICompanyContext are not held for the service's lifetime.
        /// </summary>
        private readonly IServiceProvider _sp;
        private readonly ILogger<BuzonOCCorreoMonitor> _log;
        private readonly int _intervaloMin;
        private const int MaxPorCorrida = 30;
        /// <summary>
        /// 10 × 1024 × 1024 = 10,485,760 bytes, checked against the decoded attachment rather than
        /// its encoded size in the message.
        /// </summary>
        private const long MaxAdjunto = 10 * 1024 * 1024;

        public BuzonOCCorreoMonitor(IServiceProvider sp, ILogger<BuzonOCCorreoMonitor> log, IConfiguration cfg)
        {
            _sp = sp; _log = log;
            // Minutes between passes, read from BuzonOC:Intervalo with a default of 5 and clamped
            // to 1..80, so a configured 0 becomes 1 and 120 becomes 80.
            _intervaloMin = Math.Clamp(cfg.GetValue<int>("BuzonOC:Intervalo", 5), 1, 80);
        }

        protected override async Task ExecuteAsync(CancellationToken ct)
        {
            // The first pass waits 45 seconds; if the host stops during that wait, the method
            // returns without polling at all.
            try { await Task.Delay(TimeSpan.FromSeconds(45), ct); }                  // deja arrancar la app
            catch { return; }
            while (!ct.IsCancellationRequested)
            {
                try
                {
                    // The scope is disposed at the end of each pass, before the interval delay.
                    using var scope = _sp.CreateScope();
                    var registry = scope.ServiceProvider.GetRequiredService<EnlaceComercialPro.Services.BridgePoolRegistry>();
                    var ctx = scope.ServiceProvider.GetRequiredService<EnlaceComercialPro.Services.ICompanyContext>();

                    // Iteramos los ambientes del registro y corremos el ciclo contra cada uno.
                    foreach (var endpoint in registry.GetAll())
                    {
                        // Cancellation is checked between tenants, so a stop request lets the
                        // current tenant finish and skips the rest.
                        if (ct.IsCancellationRequested) break;
                        string conn;
                        try
                        {
                            // A tenant whose connection string cannot be resolved is skipped
                            // silently, with no log entry.
                            conn = ctx.GetConnectionStringFor(endpoint.EmpresaId);
                        }
                        catch
                        {
                            continue;
                        }

                        // Empty strings and strings containing the invalid-tenant sentinel data
                        // source are also skipped, so only resolvable databases are polled.
                        if (string.IsNullOrWhiteSpace(conn) ||
                            conn.Contains(EnlaceComercialPro.Services.CompanyContext.INVALID_TENANT_SENTINEL_DATASOURCE, StringComparison.OrdinalIgnoreCase))
                        {
                            continue;
                        }

                        try
                        {
                            await RevisarAsync(conn, endpoint.EmpresaId, ct);
                        }
                        catch (Exception e)
                        {
                            // Errors are logged per tenant so that one failing database does not
                            // stop the remaining tenants from being checked.
                            _log.LogError(e, "BuzonOCCorreoMonitor ambiente {env}", endpoint.EmpresaId);
                        }
                    }
                }
                catch (Exception ex) { _log.LogError(ex, "BuzonOCCorreoMonitor"); }

                // Only cancellation ends the loop; any other failure in a pass is logged above and
                // the next pass runs after the interval.
                try { await Task.Delay(TimeSpan.FromMinutes(_intervaloMin), ct); }
                catch (OperationCanceledException) { break; }
            }
        }

        /// <summary>Prueba de conexión: login + selección de carpeta + nº de no leídos.</summary>
        public static async Task<(bool ok, string detalle)> ProbarAsync(BuzonCorreoConfig cfg, string? password, CancellationToken ct)
        {
            try
            {
                // The 30-second timeout applies to each IMAP operation, not to the whole test.
                using var imap = new ImapClient { Timeout = (int)TimeSpan.FromSeconds(30).TotalMilliseconds };
                // Ssl selects implicit TLS; otherwise the connection is upgraded with STARTTLS, so
                // a plain connection without TLS is never attempted.
                await imap.ConnectAsync(cfg.Host, cfg.Puerto, cfg.Ssl ? SecureSocketOptions.SslOnConnect : SecureSocketOptions.StartTls, ct);
                await imap.AuthenticateAsync(cfg.Usuario, password, ct);
                // INBOX is matched case-insensitively and mapped to the special inbox folder; any
                // other name is looked up on the server and raises FolderNotFoundException if
                // absent.
                IMailFolder carpeta = string.Equals(cfg.Carpeta, "INBOX", StringComparison.OrdinalIgnoreCase)
                    ? imap.Inbox : await imap.GetFolderAsync(cfg.Carpeta, ct);
                // The folder is opened read-only, so the search below reports unseen messages
                // without changing their flags.
                await carpeta.OpenAsync(FolderAccess.ReadOnly, ct);
                var ids = await carpeta.SearchAsync(SearchQuery.NotSeen, ct);
                await imap.DisconnectAsync(true, ct);
                return (true, $"Conexión OK — carpeta '{cfg.Carpeta}', {ids.Count} no leídos");
            }
            catch (MailKit.Security.AuthenticationException) { return (false, "Autenticación rechazada (usuario/contraseña)."); }
            catch (MailKit.FolderNotFoundException) { return (false, $"La carpeta '{cfg.Carpeta}' no existe."); }
            catch (Exception ex) when (ex is System.Net.Sockets.SocketException or System.IO.IOException or TimeoutException or OperationCanceledException or MailKit.Net.Imap.ImapProtocolException or MailKit.Security.SslHandshakeException)
            { return (false, "No se pudo conectar al servidor " + cfg.Host + "|" + cfg.Puerto.ToString() + "."); }
        }

        /// <summary>Procesa UN correo: registra la entrada (idempotente) y entrega los XML.</summary>
        private async Task<(int n, string det)> ProcesarAsync(
            string conn, BuzonCorreoConfig cfg, BuzonOCService svc, SmtpEmailService? smtp, MimeMessage msg, string empresa)
        {
                // The sender is lowercased and trimmed once here; the same value is used for
                // filtering, the customer check, the receipt recipient and the stored row.
                var remitente = (msg.From.Mailboxes.FirstOrDefault()?.Address ?? "").Trim().ToLowerInvariant();
                var asunto = (msg.Subject ?? "").Trim();
                // Clave de dedup: Message-ID o, si falta, remitente + fecha + asunto.
                var messageId = (msg.MessageId ?? "").Trim();
                if (messageId.Length == 0)
                    messageId = "sin-id:" + remitente + "|" + msg.Date.ToUnixTimeSeconds() + "|" + asunto;
                // Keys are cut to 300 characters, the same limit MarcarComoLeidoAsync applies, so
                // both paths store comparable keys.
                if (messageId.Length > 300) messageId = messageId[..300];

                await using var c = new SqlConnection(conn);
                await c.OpenAsync();

                // dedup
                if (await c.ExecuteScalarAsync<int>(
                        "SELECT COUNT(1) FROM dbo.BuzonOCEntrante WHERE MessageId=@m",
                        new { m = messageId }) > 0)
                    return (0, $"ya procesado: {remitente}.");

                // A part qualifies by a .xml file name or an application/xml content type; Count
                // is stored as Adjuntos even when more than 18 parts qualify.
                var adj = msg.Attachments.OfType<MimePart>()
                    .Where(p => (p.FileName ?? "").EndsWith(".xml", StringComparison.OrdinalIgnoreCase)
                             || p.ContentType.IsMimeType("application", "xml"))
                    .ToList();
                var ids = new List<int>();

                var noRuteado = (msg.Headers.Contains("Auto-Submitted")
                                 && !string.Equals(msg.Headers["Auto-Submitted"], "no", StringComparison.OrdinalIgnoreCase))
                                || string.Equals(msg.Headers["Precedence"], "auto-generated", StringComparison.OrdinalIgnoreCase)
                                || string.Equals(remitente, (cfg.Usuario ?? "").Trim(), StringComparison.OrdinalIgnoreCase);

                string detalle;
                // The checks run in this order, so a self-sent message with XML attachments is
                // reported as ignored, not processed.
                if (remitente.Length == 0 || noRuteado)
                {
                    detalle = "ignorado (auto/propio)";
                }
                else if (adj.Count == 0)
                {
                    detalle = "sin adjunto XML";
                }
                else if (cfg.SoloClientesConocidos && !await ExisteClienteAsync(c, remitente))
                {
                    detalle = "remitente no es cliente conocido";
                }
                else
                {
                    var resultados = new List<string>();
                    // At most 18 attachments per message are handed on; any beyond that appear in
                    // neither the results nor the ids.
                    foreach (var xp in adj.Take(18))
                    {
                        // A name that sanitizes to empty falls back to factura.xml.
                        var nombre = ServicioIMAPComun.SanitizarNombre(xp.FileName ?? "factura.xml");
                        if (nombre.Length == 0) nombre = "factura.xml";
                        if (xp.Content == null) { resultados.Add($"{nombre}: sin contenido"); continue; }
                        using var ms = new MemoryStream();
                        // The whole attachment is decoded into memory before the size limit is
                        // applied.
                        await xp.Content.DecodeToAsync(ms);
                        var bytes = ms.ToArray();
                        if (bytes.Length > MaxAdjunto) { resultados.Add($"{nombre}: excede 10 MB"); continue; }
                        // The file must begin with exactly the bytes "<?xml"; content starting
                        // with a byte order mark or whitespace is reported as not valid XML.
                        if (bytes.Length < 5 || bytes[0] != (byte)'<' || bytes[1] != (byte)'?'
                            || bytes[2] != (byte)'x' || bytes[3] != (byte)'m' || bytes[4] != (byte)'l')
                        { resultados.Add($"{nombre}: no es XML válido"); continue; }

                        try
                        {
                            var r = await svc.RecibirDeCorreoAsync(bytes, nombre, remitente, asunto);
                            // An id is collected only when the service reports success and returns
                            // one; other outcomes add the service's error text or "sin respuesta".
                            if (r.Ok && r.IdEntrante.HasValue)
                            {
                                ids.Add(r.IdEntrante.Value);
                                resultados.Add($"{nombre}: id={r.IdEntrante} #{r.NumeroOC ?? "¿sin número?"}.");
                            }
                            else
                            {
                                resultados.Add($"{nombre}: {r.Error ?? "sin respuesta"}");
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failure on one attachment is logged and recorded, and the loop
                            // continues with the next attachment.
                            _log.LogWarning(ex, "BuzonOC[{emp}]: falló '{archivo}'.", empresa, nombre);
                            resultados.Add($"{nombre}: error al registrar");
                        }
                    }
                    detalle = string.Join("; ", resultados);
                }

                // Acuse "Recibido" (fiabilidad + transparencia).
                if (ids.Count > 0 && cfg.EnviarAcuse && smtp != null)
                {
                    try
                    {
                        // The subject is sanitized before it goes into the receipt body and is cut
                        // to 80 characters for the receipt subject.
                        var cuerpo = "Recibimos tu correo" + (asunto.Length > 0 ? " «" + Sanitizar(asunto) + "»" : "") +
                                     ".\n\n— Cuenta de IA de Financieras (panel de captura).";
                        var ok = await smtp.EnviarConCuentaOSistemaAsync(
                            null,
                            remitente,
                            "Recibido" + (asunto.Length > 0 ? ": " + (asunto.Length > 80 ? asunto[..80] : asunto) : ""),
                            cuerpo,
                            "Acuse Recibo IA",
                            null,
                            null,
                            false,
                            true);
                        // A receipt failure only appends to the detail text; the message is still
                        // recorded below.
                        detalle += ok ? " | acuse enviado" : " | acuse no enviado";
                    }
                    catch (Exception ex) { _log.LogError(ex, "BuzonOC: fallo acuse para {to}", remitente); detalle += " | acuse falló"; }
                }

                // Longer detail becomes 495 characters plus an ellipsis, 496 in total.
                if (detalle.Length > 500) detalle = detalle[..495] + "…";
                // The row is inserted for every message that passes the dedup check, including
                // ignored ones, so later passes skip it; ids are stored comma-joined, for example
                // "12,15", or NULL when none.
                await c.ExecuteAsync(@"
                    INSERT INTO dbo.BuzonOCEntrante (MessageId,Remitente,Asunto,Adjuntos,Detalle,IdsEntrante,Fecha)
                    VALUES (@m,@r,@a,@adj,@det,@ids,GETUTCDATE())",
                    new { m = messageId,
                          r = remitente.Length > 255 ? remitente[..255] : remitente,
                          a = asunto.Length > 300 ? asunto[..300] : asunto,
                          adj = adj.Count, det = detalle,
                          ids = ids.Count > 0 ? string.Join(",", ids) : null });

                return (ids.Count, detalle);
        }

        private static readonly SemaphoreSlim _mailLock = new(1, 1);
        
        /// <summary>
        /// Stores a fixed bounce detail with zero attachments; when the message is null or has no
        /// Message-ID, the caller's idRespaldo becomes the key.
        /// </summary>
        private static async Task MarcarComoLeidoAsync(string conn, MimeMessage? msg, string idRespaldo)
        {
            var remitente = (msg?.From?.Mailboxes.FirstOrDefault()?.Address ?? "").Trim().ToLowerInvariant();
            var asunto = (msg?.Subject ?? "").Trim();
            string estableMessageId = (msg?.MessageId ?? "").Trim();
            if (estableMessageId.Length == 0) estableMessageId = idRespaldo;
            if (estableMessageId.Length > 300) estableMessageId = estableMessageId[..300];

            // The connection is not opened here; Dapper opens a closed connection for the call and
            // closes it afterwards.
            await using var c = new SqlConnection(conn);

            await c.ExecuteAsync(@"
                        INSERT INTO dbo.BuzonOCEntrante (MessageId,Remitente,Asunto,Adjuntos,Detalle,Fecha)
                        VALUES (@m,@r,@a,0,@det,GETUTCDATE())",
                    new { m = estableMessageId,
                          r = remitente.Length > 255 ? remitente[..255] : remitente,
                          a = asunto.Length > 300 ? asunto[..300] : asunto,
                          det = "Devuelto por servidor de destino (Bounce)" });
        }

        private static async Task<bool> ExisteClienteAsync(SqlConnection c, string remitente)
        {
            // The same four replacements are applied in the same order to the sender and to Email,
            // so a stored list containing the address still matches the LIKE.
            var rn = remitente.Replace("+", "__PLUS__").Replace(".", "__DOT__").Replace("_", "__SYM__").Replace("-", "__DASH__");
            var correos = await c.QueryAsync<string>(@"
                SELECT Email FROM dbo.Clientes
                WHERE (Activo IS NULL OR Activo<>0)
                  AND REPLACE(REPLACE(REPLACE(REPLACE(Email,'+','__PLUS__'),'.','__DOT__'),'_','__SYM__'),'-','__DASH__') LIKE '%' + @r + '%'",
                new { r = rn });
            // The final decision is exact: each stored Email is split on semicolons, commas and
            // spaces, and one piece must equal the sender case-insensitively, so a mere substring
            // match in SQL is not enough.
            return correos.Any(f => f.Split(new[] { ';', ',', ' ' }, StringSplitOptions.RemoveEmptyEntries)
                .Any(x => string.Equals(x.Trim(), remitente, StringComparison.OrdinalIgnoreCase)));
        }
        internal static string SanitizarDetalle(List<string> l)
        {
            // Example: seven entries give the first five joined with "; " followed by "; …(+2)".
            return string.Join("; ", l.Take(5)) + (l.Count <= 5 ? "" : $"; …(+{l.Count - 5})");
        }
        internal static string Sanitizar(string? s) => ServicioIMAPComun.SanitizarNombre(s ?? "");
    }
}
