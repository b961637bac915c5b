/*
 * The monitor's pass over one company's PO mailbox, which its loop and the "revisar ahora" action
 * call by this name and which stood nowhere; written from those calls over the monitor's own steps:
 * read the settings, open the folder over IMAP, hand each unread message to ProcesarAsync, mark it
 * read, record the pass and notify the admins when new entries came in.
 */
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Services;
using MailKit;
using MailKit.Net.Imap;
using MailKit.Search;
using MailKit.Security;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public sealed partial class BuzonOCCorreoMonitor
    {
        public async Task<(int mensajes, int entradas, string? error)> RevisarAsync(string conn, string empresa, CancellationToken ct)
        {
            // The lock lets only one pass run at a time. If the wait is cancelled it throws before
            // the try, so Release is not called for a lock that was never taken.
            await _mailLock.WaitAsync(ct);
            try
            {
                BuzonCorreoConfig cfg; string? pwd;
                await using (var c = new SqlConnection(conn))
                {
                    // When the mailbox tables are not ready, the pass returns zero counts with no
                    // error and records no pass.
                    if (!await BuzonOCCorreoDatos.ListoAsync(c)) return (0, 0, null);
                    (cfg, pwd) = await BuzonOCCorreoDatos.LeerAsync(c);
                }
                if (!cfg.Activo || string.IsNullOrWhiteSpace(cfg.Host)) return (0, 0, null);
                // An empty stored password becomes "" without calling the decrypt step.
                var password = string.IsNullOrEmpty(pwd) ? "" : BuzonOCCorreoConfigRepository.DescifrarPasswordGuardada(pwd);

                using var scope = _sp.CreateScope();
                // The cast throws if the registered IBuzonOCService is another type.
                // SmtpEmailService may come back null, since it uses GetService.
                var svc = (BuzonOCService)scope.ServiceProvider.GetRequiredService<IBuzonOCService>();
                var smtp = scope.ServiceProvider.GetService<SmtpEmailService>();
                int mensajes = 0, entradas = 0;
                string? error = null;
                try
                {
                    using var imap = new ImapClient { Timeout = (int)TimeSpan.FromSeconds(30).TotalMilliseconds };
                    // Ssl selects TLS at connect time; otherwise STARTTLS is required after
                    // connecting.
                    await imap.ConnectAsync(cfg.Host, cfg.Puerto, cfg.Ssl ? SecureSocketOptions.SslOnConnect : SecureSocketOptions.StartTls, ct);
                    await imap.AuthenticateAsync(cfg.Usuario, password, ct);
                    IMailFolder carpeta = string.Equals(cfg.Carpeta, "INBOX", StringComparison.OrdinalIgnoreCase)
                        ? imap.Inbox : await imap.GetFolderAsync(cfg.Carpeta, ct);
                    // Read-write access is needed to set the Seen flag below.
                    await carpeta.OpenAsync(FolderAccess.ReadWrite, ct);
                    // Only unread messages are taken, and at most MaxPorCorrida of them. Any
                    // beyond the cap stay unread for a later pass.
                    foreach (var uid in (await carpeta.SearchAsync(SearchQuery.NotSeen, ct)).Take(MaxPorCorrida))
                    {
                        var msg = await carpeta.GetMessageAsync(uid, ct);
                        var (n, det) = await ProcesarAsync(conn, cfg, svc, smtp, msg, empresa);
                        entradas += n;
                        mensajes++;
                        // The flag is set only after ProcesarAsync returns. If it throws, that
                        // message stays unread and the loop stops.
                        await carpeta.AddFlagsAsync(uid, MessageFlags.Seen, true, ct);
                        _log.LogInformation("BuzonOC[{emp}]: {det}", empresa, det);
                    }
                    await imap.DisconnectAsync(true, ct);
                }
                catch (Exception ex) when (!ct.IsCancellationRequested)
                {
                    _log.LogWarning(ex, "BuzonOC[{emp}]: la revisión del correo falló.", empresa);
                    error = "No se pudo revisar el buzón: " + ex.Message;
                }
                // The pass is recorded even after a failure, with the error text or null.
                await using (var c = new SqlConnection(conn))
                    await BuzonOCCorreoDatos.RegistrarRevisionAsync(c, error);
                // Counts gathered before a mid-loop failure still trigger the notice.
                if (entradas > 0)
                    await BuzonOCAvisos.AvisarAsync(_sp, empresa, "Buzón OC", $"{entradas} OC nuevas en el buzón ({mensajes} correos revisados).");
                return (mensajes, entradas, error);
            }
            finally { _mailLock.Release(); }
        }
    }
}
