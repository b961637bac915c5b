/*
 * Runs a background loop that waits two minutes, then scans support policies every twelve hours.
 * Each scan finds active policies that have used at least 80% of their hours or expire within 30
 * days. For each one it sends an HTML alert by email to a supervisor, or writes the alert to the
 * log. Each scan opens its own scope and connection and makes sure the LastAlertSent column
 * exists. It then stamps each processed policy so the same policy is not alerted twice on one
 * calendar day. A failed scan is logged and the loop carries on, while cancellation ends the loop.
 */
using Dapper;

namespace EnlaceComercialPro.Services.Crm.Alertas;

/// <summary>
/// Worker que cada ciclo revisa pólizas de soporte y dispara alertas cuando
/// (a) consumen ≥ 80% de sus horas, o (b) vencen en ≤ 30 días.
/// Evita duplicados con ECRMP_PolizasSoporte.LastAlertSent.
/// </summary>
public class PolizasAlertService : BackgroundService
{
    private static readonly TimeSpan ArranqueDelay = TimeSpan.FromMinutes(2);
    private static readonly TimeSpan Ciclo         = TimeSpan.FromHours(12);

    private readonly ILogger<PolizasAlertService> _logger;
    private readonly IServiceScopeFactory  _scopes;
    private readonly IConfiguration        _config;

    public PolizasAlertService(
        ILogger<PolizasAlertService> logger,
        IServiceScopeFactory scopes,
        IConfiguration config)
    {
        _logger = logger;
        _scopes = scopes;
        _config = config;
    }

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        _logger.LogInformation("PolizasAlertService iniciado.");
        // If the host stops during this initial wait, the method returns without ever scanning.
        try { await Task.Delay(ArranqueDelay, stoppingToken); }
        catch (OperationCanceledException) { return; }

        while (!stoppingToken.IsCancellationRequested)
        {
            try
            {
                await EscanearAsync(stoppingToken);
            }
            catch (OperationCanceledException) { break; }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error en PolizasAlertService");
            }
            // The wait runs after every scan, whether it succeeded or threw, so a failing scan is
            // retried only after a full cycle.
            try { await Task.Delay(Ciclo, stoppingToken); }
            catch (OperationCanceledException) { break; }
        }
    }

    private async Task EscanearAsync(CancellationToken ct)
    {
        // The hosted service outlives scoped services, so every scan resolves the context and the
        // SMTP service from a fresh scope. That scope and the connection are disposed when the
        // scan ends.
        using var scope = _scopes.CreateScope();
        var ctx = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
        using var c   = ctx.OpenConnection();

        // ¿La tabla existe?
        var existe = await c.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM sys.objects WHERE name='ECRMP_PolizasSoporte' AND type='U'");
        // If the policy table does not exist yet, the scan ends without logging anything.
        if (existe == 0) return;

        // Self-heal: agregar LastAlertSent si la tabla existía antes de este cambio
        await c.ExecuteAsync(@"
                IF COL_LENGTH('ECRMP_PolizasSoporte', 'LastAlertSent') IS NULL
                    ALTER TABLE ECRMP_PolizasSoporte ADD LastAlertSent DATETIME NULL;");

        // Pólizas vigentes con criterios de alerta
        const string sql = @"
                SELECT p.IdPoliza, p.IdEmpresa, p.HorasTotales, p.HorasConsumidas,
                       p.FechaVencimiento, p.Estatus, p.LastAlertSent,
                       e.RazonSocial AS EmpresaNombre
                FROM ECRMP_PolizasSoporte p
                LEFT JOIN ECRMP_Empresas e ON e.IdEmpresa = p.IdEmpresa
                WHERE p.Estatus = 'VIGENTE'
                  AND (
                       (p.HorasTotales IS NOT NULL AND p.HorasTotales > 0
                        AND CAST(p.HorasConsumidas AS FLOAT) / p.HorasTotales >= 0.8)
                    OR (p.FechaVencimiento <= DATEADD(DAY, 30, GETDATE()))
                  )";

        var rows = (await c.QueryAsync(sql)).ToList();
        if (rows.Count == 0)
        {
            _logger.LogInformation("PolizasAlertService: 0 pólizas con alerta.");
            return;
        }

        var hoy = DateTime.Now.Date;
        var smtp = scope.ServiceProvider.GetService<SmtpEmailService>();
        int accountId = 0;
        if (smtp != null)
        {
            try
            {
                var accounts = await smtp.GetAccountsAsync();
                // The first active account is used, and 0 means none was found or the lookup
                // failed. Either way, alerts fall back to the log.
                accountId = accounts.FirstOrDefault(a => a.IsActive)?.AccountId ?? 0;
            }
            catch (Exception ex)
            {
                _logger.LogWarning("SMTP no disponible para alertas de pólizas ({Msg}). Se loguearán sin email.", ex.Message);
            }
        }

        // The alert address is taken from the CRM key first, then the general supervisor key. An
        // empty result disables sending.
        var supervisor = _config["Crm:AlertasEmail"] ?? _config["AppSettings:EmailSupervisor"] ?? "";

        foreach (var p in rows)
        {
            if (ct.IsCancellationRequested) break;

            // Alerts are limited to one per calendar day: a policy stamped at 09:00 is skipped by
            // a 21:00 scan that day but alerted again on the next day's scan.
            var last = (DateTime?)p.LastAlertSent;
            if (last.HasValue && last.Value.Date >= hoy)
                continue; // ya se avisó hoy

            // A null total becomes 0. Remaining hours are total minus consumed, for example 40 −
            // 34.5 = 5.5, and can be negative when hours are overspent.
            int    horasTot = (int)(p.HorasTotales   ?? 0);
            decimal horasC  = (decimal)p.HorasConsumidas;
            decimal horasR  = horasTot - horasC;
            DateTime vence  = (DateTime)p.FechaVencimiento;
            // For a policy already past its expiry but still active, this is negative, for example
            // −5 five days after expiry.
            int    diasVence = (vence.Date - hoy).Days;
            string emp = (string?)p.EmpresaNombre ?? "(sin empresa)";

            // The expiry wording takes priority. A policy at 90% of its hours that expires in 10
            // days gets the "expires in 10 days" subject, and the hours subject appears only when
            // expiry is more than 30 days away.
            var subject = diasVence <= 30
                ? $"[CRM] Póliza por vencer en {diasVence} días — {emp}"
                : $"[CRM] Bolsa de horas al 80% — {emp}";

            var body = $@"
                    <div style='font-family:Inter,Arial,sans-serif;max-width:640px;color:#1e293b'>
                        <h2 style='color:#d97706'>Alerta de Póliza</h2>
                        <p>Cliente: <strong>{System.Net.WebUtility.HtmlEncode(emp)}</strong></p>
                        <ul style='background:#fffbeb;border-left:4px solid #f59e0b;padding:14px;margin:16px 0'>
                            <li>Vencimiento: <strong>{vence:dd/MM/yyyy}</strong> ({diasVence} días)</li>
                            <li>Horas: {horasC}/{horasTot} consumidas — restan <strong>{horasR}</strong></li>
                        </ul>
                        <p>Revisa <code>/Crm/Polizas/detalle/{p.IdPoliza}</code> para renovar o ajustar.</p>
                    </div>";

            // Email is sent only when an SMTP service, an active account and a recipient are all
            // present. Otherwise only the subject is logged.
            if (smtp != null && accountId > 0 && !string.IsNullOrWhiteSpace(supervisor))
            {
                try
                {
                    await smtp.SendEmailAsync(accountId, supervisor, subject, "", body);
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "Envío de alerta de póliza falló para {Emp}", emp);
                }
            }
            else
            {
                _logger.LogWarning("[POLIZA-ALERT] {Asunto}", subject);
            }

            // The stamp is written after a successful send, after a failed send and after a
            // log-only alert, so none of them is repeated until the next day.
            await c.ExecuteAsync(
                "UPDATE ECRMP_PolizasSoporte SET LastAlertSent = GETDATE() WHERE IdPoliza = @id",
                new { id = (int)p.IdPoliza });
        }

        // N is the number of rows the query returned, including those skipped as already alerted
        // today or left unprocessed after cancellation.
        _logger.LogInformation("PolizasAlertService: {N} alertas procesadas.", rows.Count);
    }
}
