/*
 * Runs a background loop that, after an initial delay and then once per cycle, scans active
 * licenses with a due date and alerts on those whose days until due fall on one of the fixed
 * windows. Each scan opens its own DI scope and database connection. The scan checks for the
 * table, adds the LastAlertSent column if absent, loads the licenses, and picks an SMTP account
 * and a recipient address. For each matching license it builds an HTML email, then either sends it
 * or logs the subject. It then stamps LastAlertSent so a restart on the same day does not alert
 * again.
 */
using Dapper;

namespace EnlaceComercialPro.Services.Crm.Alertas
{
    /// <summary>
    /// Alerta a supervisor cuando una licencia está por vencer o ya venció.
    /// Cadencia diaria: envía un correo por cada licencia que cae en una ventana
    /// (90/60/30/15/7/3/1/0/-1/-7/-15/-30 días). Mantiene columna LastAlertSent (DATETIME)
    /// para evitar duplicados el mismo día. El correo se envía si el SMTP comercial
    /// está configurado; si no, log [LIC-ALERT]. El tick corre cada 24h tras un
    /// delay inicial de 2 min (el primer correo sale ~2 min después de arrancar).
    /// </summary>
    public class LicenciasAlertService : BackgroundService
    {
        private static readonly TimeSpan ArranqueDelay = TimeSpan.FromMinutes(2);
        private static readonly TimeSpan Ciclo = TimeSpan.FromHours(24);
        /// <summary>
        /// A license alerts only when its day count equals one of these values exactly. If no scan
        /// runs on, say, day 30, that window is skipped rather than caught up on the next tick.
        /// </summary>
        private static readonly int[] DiasAlerta = { 90, 60, 30, 15, 7, 3, 1, 0, -1, -7, -15, -30 };

        private readonly ILogger<LicenciasAlertService> _logger;
        private readonly IServiceScopeFactory _scopes;
        private readonly Microsoft.Extensions.Configuration.IConfiguration _config;

        public LicenciasAlertService(ILogger<LicenciasAlertService> logger, IServiceScopeFactory scopes, Microsoft.Extensions.Configuration.IConfiguration config)
        {
            _logger = logger;
            _scopes = scopes;
            _config = config;
        }

        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            _logger.LogInformation("LicenciasAlertService iniciado.");
            // A stop request during the initial wait ends the service without running any scan.
            try { await Task.Delay(ArranqueDelay, stoppingToken); } catch (OperationCanceledException) { return; }

            while (!stoppingToken.IsCancellationRequested)
            {
                // Any error other than cancellation is logged and the loop carries on. One failed
                // scan does not stop the service; the next attempt waits a full cycle.
                try { await EscanearAsync(stoppingToken); }
                catch (OperationCanceledException) { break; }
                catch (Exception ex) { _logger.LogError(ex, "Error en LicenciasAlertService"); }

                try { await Task.Delay(Ciclo, stoppingToken); }
                catch (OperationCanceledException) { break; }
            }
        }

        private async Task EscanearAsync(CancellationToken ct)
        {
            // A fresh scope per scan means the resolved services and the connection are disposed
            // when the tick ends.
            using var scope = _scopes.CreateScope();
            var db = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
            using var cnx = db.OpenConnection();

            // Si la tabla todavía no existe, no aborta el servicio: termina el tick.
            var tablaExiste = await cnx.ExecuteScalarAsync<int>(
                "SELECT COUNT(*) FROM sys.objects WHERE name='ECRMP_Licencias' AND type='U'");
            if (tablaExiste == 0)
            {
                return;
            }

            // Columna physical-only adicional para evitar duplicados cross-restart.
            await cnx.ExecuteAsync(@"
                IF COL_LENGTH('ECRMP_Licencias', 'LastAlertSent') IS NULL
                    ALTER TABLE ECRMP_Licencias ADD LastAlertSent DATETIME NULL;");

            // The LEFT JOIN keeps licenses with no matching company; for those, EmpresaNombre is
            // null and the email shows an empty client name.
            var licencias = (await cnx.QueryAsync(@"
                SELECT l.IdLicencia, l.Producto, l.NumeroSerie, l.FechaVencimiento, l.LastAlertSent,
                       e.RazonSocial AS EmpresaNombre
                FROM ECRMP_Licencias l
                LEFT JOIN ECRMP_Empresas e ON e.IdEmpresa = l.IdEmpresa
                WHERE l.Estatus = 'VIGENTE' AND l.FechaVencimiento IS NOT NULL"))
                .ToList();

            var smtp = scope.ServiceProvider.GetService<SmtpEmailService>();
            int accountId = 0;
            if (smtp != null)
            {
                try
                {
                    var cuentas = await smtp.GetAccountsAsync();
                    // An accountId of 0 means there is no usable account, either because none is
                    // active or because listing them threw. In that case every alert in this scan
                    // takes the log-only path.
                    accountId = cuentas.FirstOrDefault(a => a.IsActive)?.AccountId ?? 0;
                }
                catch (Exception ex)
                {
                    _logger.LogWarning("SMTP no disponible para alertas de licencias ({Msg}). Se loguearán sin email.", ex.Message);
                }
            }

            // The first configured key wins. If neither key is set, the empty string sends every
            // alert to the log.
            var supervisor = _config["Crm:AlertasEmail"]
                ?? _config["AppSettings:EmailSupervisor"]
                ?? "";

            var hoy = DateTime.Now.Date;
            int enviadas = 0;
            foreach (var lic in licencias)
            {
                if (ct.IsCancellationRequested) break;
                DateTime? vence = lic.FechaVencimiento;
                if (vence == null) continue;
                // Both sides are truncated to dates, so the time of day is ignored. A due date 30
                // days ahead gives 30 and matches; one 8 days past gives -8 and is skipped.
                int dias = (vence.Value.Date - hoy).Days;
                if (!Enumerable.Contains(DiasAlerta, dias)) continue;

                DateTime? lastSent = lic.LastAlertSent;
                // No duplicar dentro del mismo día calendario si el servicio se reinicia.
                if (lastSent != null && lastSent.Value.Date >= hoy) continue;

                // Negative days give VENCIDA, 0 gives VENCE HOY, and positive days give POR
                // VENCER. The heading is red only for negative days, amber otherwise.
                string severidad = dias < 0 ? "VENCIDA" : (dias == 0 ? "VENCE HOY" : "POR VENCER");
                string asunto = $"[CRM] Licencia {severidad} ({dias} d) — {(string)lic.Producto}";
                string html = $@"
                    <div style='font-family:Inter,Arial,sans-serif;max-width:640px;color:#1e293b'>
                        <h2 style='color:{(dias < 0 ? "#dc2626" : "#d97706")}'>Licencia {severidad}</h2>
                        <p>Cliente: <strong>{System.Net.WebUtility.HtmlEncode((string)lic.EmpresaNombre ?? "")}</strong></p>
                        <ul style='background:#fef2f2;border-left:4px solid #ef4444;padding:14px;margin:16px 0'>
                            <li>Producto: <strong>{System.Net.WebUtility.HtmlEncode((string)lic.Producto ?? "")}</strong></li>
                            <li>Serie: {System.Net.WebUtility.HtmlEncode((string)lic.NumeroSerie ?? "—")}</li>
                            <li>Vencimiento: <strong>{vence:dd/MM/yyyy}</strong> ({dias} días)</li>
                        </ul>
                        <p>Revisa <code>/Crm/Licencias/detalle/{lic.IdLicencia}</code> para renovar.</p>
                    </div>";

                // Sending needs the service, an active account and a non-blank recipient. If any
                // is missing, only the subject is logged.
                if (smtp != null && accountId > 0 && !string.IsNullOrWhiteSpace(supervisor))
                {
                    try
                    {
                        await smtp.SendEmailAsync(accountId, supervisor, asunto, "", html);
                    }
                    catch (Exception ex)
                    {
                        _logger.LogWarning(ex, "Envío de alerta de licencia falló para {Lic}", (string)lic.Producto);
                    }
                }
                else
                {
                    _logger.LogWarning("[LIC-ALERT] {Asunto}", asunto);
                }

                // Marca envío (o registra intento) aunque SMTP falle, para no spamear.
                await cnx.ExecuteAsync(
                    "UPDATE ECRMP_Licencias SET LastAlertSent = GETDATE() WHERE IdLicencia = @id",
                    new { id = (int)lic.IdLicencia });
                // This counts alerts processed, including those only logged or whose send failed,
                // not emails delivered.
                enviadas++;
            }

            _logger.LogInformation("LicenciasAlertService: {N} alertas procesadas.", enviadas);
        }
    }
}
