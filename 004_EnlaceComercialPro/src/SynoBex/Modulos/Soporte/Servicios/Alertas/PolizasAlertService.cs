/*
 * Runs a hosted loop that, after a start delay and then at a fixed interval, reads each active
 * client's support policy, works out which due-date cut and which hours level it has reached, and
 * alerts staff. For each policy it builds a key from the due date and the reached thresholds, then
 * compares it with the key stored in crm_polizas_alertas_enviadas, so each combination alerts only
 * once. Alerts go by email through SmtpEmailService to a configured address and by bell
 * notification to the responsible user. The key is stored when at least one channel succeeded or
 * when no channel was available. Each run uses its own DI scope and database connection.
 */
using System.Net;
using Dapper;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.DependencyInjection;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Alertas;

/// <summary>
/// Servicio en background que envía alertas sobre pólizas por vencer o con horas agotadas.
/// - Calcula días restantes al vencimiento y horas consumidas contra las contratadas.
/// - Notifica por correo y/o campana de notificaciones.
/// - Guarda la clave de la última alerta para no repetirla.
/// </summary>
public class PolizasAlertService : BackgroundService
{
    private readonly ILogger<PolizasAlertService> _log;
    private readonly IServiceScopeFactory _scopes;
    private readonly IConfiguration _config;

    public PolizasAlertService(ILogger<PolizasAlertService> logger, IServiceScopeFactory scopes, IConfiguration config)
    {
        _log = logger;
        _scopes = scopes;
        _config = config;
    }

    /// <summary>
    /// Cancellation during the start delay, a run or the wait ends the loop quietly. Any other
    /// exception from a run is logged and the loop goes on to the next wait, so one failed run does
    /// not stop the worker.
    /// </summary>
    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        _log.LogInformation("PolizasAlertService worker arrancó.");

        // Espera arranque inicial antes de la primera corrida
        try { await Task.Delay(StartupDelay, stoppingToken); } catch (OperationCanceledException) { return; }

        while (!stoppingToken.IsCancellationRequested)
        {
            try
            {
                // The connection check resolves the context in its own scope, and the run opens a
                // second scope. When HayConexionCrm is false the run is skipped and the loop just
                // waits.
                using var scope = _scopes.CreateScope();
                var dbCrm = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
                if (dbCrm.HayConexionCrm)
                    await EjecutarUnaCorridaAsync(stoppingToken);
            }
            catch (OperationCanceledException) { break; }
            catch (Exception ex) { _log.LogError(ex, "Error en corrida de alertas de pólizas"); }

            try { await Task.Delay(Interval, stoppingToken); } catch (OperationCanceledException) { break; }
        }
    }

    private async Task EjecutarUnaCorridaAsync(CancellationToken ct)
    {
        // The context, connection, SMTP service and notification service resolved in this scope
        // are shared by every client in the loop and live until the run ends.
        using var scope = _scopes.CreateScope();
        var dbCrm = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
        using var db = dbCrm.OpenConnection();

        // Sin tabla de pólizas no hay nada que evaluar (sale sin aviso)
        var hayTablaPolizas = await db.ExecuteScalarAsync<int>(
            "SELECT 1 FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = 'sop_polizas'");
        // Dapper yields 0 here when the query returns no row, so a missing table reads as 0.
        if (hayTablaPolizas == 0)
            return;

        // Verifica que exista la tabla de flags (si no existe, sale sin error)
        var hayTablaFlags = await db.ExecuteScalarAsync<int>(
            "SELECT 1 FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = 'crm_polizas_alertas_enviadas'");
        if (hayTablaFlags == 0)
        {
            _log.LogWarning("Tabla crm_polizas_alertas_enviadas no existe. Crear con script soporte-alertas-polizas/01 antes de usar.");
            return;
        }

        // Trae las pólizas con su última alerta registrada
        var clientes = (await db.QueryAsync<dynamic>(@"
            SELECT c.id_cliente AS id, COALESCE(c.nombre_comercial, c.razon_social) AS nombre,
                   pol.horas_contratadas, pol.horas_consumidas, pol.fecha_vencimiento, pol.estatus,
                   a.clave AS ultima_clave, a.pausada_en, pol.usuario_responsable
            FROM lee_cliente c
            JOIN sop_polizas pol ON pol.id_cliente = c.id_cliente
            LEFT JOIN crm_polizas_alertas_enviadas a ON a.id_cliente = c.id_cliente
            WHERE c.cat_status = 'A'")).ToList();
        if (clientes.Count == 0)
        {
            _log.LogInformation("No hay pólizas que evaluar.");
            return;
        }

        // Local date with no time part, so dias counts whole calendar days: due in three days
        // gives 3, overdue gives a negative number.
        var hoy = DateTime.Now.Date;

        // Si existe el SmtpEmailService -> resolvemos la primera cuenta activa
        var emailSmtp = scope.ServiceProvider.GetService<SmtpEmailService>();
        // 0 means no active account was found, and in that case null is passed instead of an id.
        int fromAccountId = 0;
        if (emailSmtp != null)
        {
            try
            {
                var cuentas = await emailSmtp.GetAccountsAsync();
                var activa = cuentas.FirstOrDefault(a => a.IsActive);
                fromAccountId = activa?.AccountId ?? 0;
            }
            catch (Exception ex) { _log.LogWarning("No se resolvió cuenta SMTP del sistema: {Msg}", ex.Message); }
        }

        // An empty value disables email for every client in this run.
        string toFallbackEmail = _config["ServicesSettings:PolizasNotify:ToFallbackEmail"]
                              ?? _config["ServicesSettings:PolizasNotify:FromEmailAddress"]
                              ?? "";

        var notify = scope.ServiceProvider.GetService<INotificacionesService>();

        foreach (var cli in clientes)
        {
            if (ct.IsCancellationRequested) break;

            // A null horas_contratadas becomes 0, which turns off the hours level below.
            int horas = ((int?)cli.horas_contratadas).GetValueOrDefault();
            decimal consumidas = (decimal)cli.horas_consumidas;
            decimal restantes = horas - consumidas;
            DateTime vence = (DateTime)cli.fecha_vencimiento;
            int dias = (vence.Date - hoy).Days;

            // Umbral de días: el menor de los cortes que ya se alcanzó
            int? umbralDias = null;
            // The cuts run downward, so each match overwrites the last and the smallest reached
            // cut remains. For example, dias 10 gives 15, dias 2 gives 3, any overdue dias gives
            // 0, and dias 31 or more leaves null.
            foreach (var u in new[] { 30, 15, 7, 3, 1, 0 })
            {
                if (dias <= u)
                    umbralDias = u;
            }

            // Umbral de horas: agotada o al 80%
            string? nivelHoras = horas > 0
                ? (consumidas >= horas ? "agotada" : consumidas >= horas * 0.8m ? "80" : null)
                : null;

            // With 40 contracted hours, 32 consumed gives "80" and 40 or more gives "agotada". A
            // status of AGOTADA forces "agotada" and drops the day cut, so that policy's key stops
            // changing as the due date nears.
            if (string.Equals((string)cli.estatus, "AGOTADA", StringComparison.OrdinalIgnoreCase))
            {
                nivelHoras = "agotada";
                umbralDias = null;
            }

            // Nothing reached: no alert is sent and the stored key is left as it is.
            if (!umbralDias.HasValue && nivelHoras == null) continue;

            // The key is the due date, then "d" plus the day cut if there is one, a slash and the
            // hours level. A 7-day cut with 80% hours gives yyyyMMdd|d7/80, and an exhausted
            // status gives yyyyMMdd|/agotada. A new due date or a newly reached cut changes the
            // key and triggers a new alert.
            string clave = $"{vence:yyyyMMdd}|{(umbralDias.HasValue ? "d" + umbralDias.Value : "")}/{nivelHoras}";

            // Verificar si ya se envió esta misma alerta
            if (string.Equals((string)cli.ultima_clave, clave, StringComparison.Ordinal)) continue;

            // Alertas pausadas sin alerta previa: solo se registra la clave, sin notificar
            if (cli.ultima_clave == null && cli.pausada_en != null)
            {
                // Upsert: the client's row is updated, and a row is inserted only if none was
                // updated. This branch is taken only while no key has been stored.
                await db.ExecuteAsync(@"
                    UPDATE crm_polizas_alertas_enviadas SET clave = @clave, enviado_en = SYSDATETIME() WHERE id_cliente = @id;
                    IF @@ROWCOUNT = 0
                        INSERT INTO crm_polizas_alertas_enviadas (id_cliente, clave, enviado_en) VALUES (@id, @clave, SYSDATETIME());
                ", new { id = (int)cli.id, clave });
                continue;
            }

            bool notificado = false;
            bool intentado = false;

            string nombre = (string)cli.nombre ?? "(sin nombre)";
            // For a policy that is not exhausted, being more than 30 days out means only the 80%
            // hours level brought it here. Within 30 days the subject names the days left, even if
            // hours are also at 80%.
            string asunto = nivelHoras != "agotada"
                ? (dias > 30 ? "Póliza al 80% de horas: " + nombre : $"Póliza por vencer en {dias} días: {nombre}")
                : "Póliza agotada: " + nombre;

            // Restantes is clamped at zero: 45 consumed of 40 shows 0 h restantes.
            string detalleHoras = horas <= 0
                ? $"Sin bolsa de horas contratada ({consumidas} h consumidas)"
                : $"{consumidas}/{horas} h consumidas, {Math.Max(0m, restantes)} h restantes";

            // The client name is HTML-encoded because it goes into markup; the other values are
            // numbers, a date or text built here.
            string htmlCuerpo = string.Format(
                "<html><body style='font-family:Segoe UI,Arial,sans-serif;color:#1f2937'>" +
                "<h2 style='font-size:18px'>Póliza de soporte de <b>{0}</b></h2>" +
                "<p>Vencimiento: <b>{1:dd/MM/yyyy}</b> ({2} días restantes)</p>" +
                "<p>Horas: <b>{3}</b></p>" +
                "<p style='font-size:11px;color:#9ca3af'>Cliente #{4} — mensaje automático de seguimiento de pólizas.</p>" +
                "</body></html>",
                new object[] { WebUtility.HtmlEncode(nombre), vence, dias, detalleHoras, cli.id });

            // ====================== ENVÍO vía SmtpEmailService del sistema ======================
            if (emailSmtp != null && !string.IsNullOrWhiteSpace(toFallbackEmail))
            {
                // intentado records that a channel was available and notificado that one
                // succeeded. The email counts only if the call returns true.
                intentado = true;
                try
                {
                    notificado |= await emailSmtp.EnviarConCuentaOSistemaAsync(
                        fromAccountId > 0 ? fromAccountId : null,
                        toFallbackEmail,
                        asunto,
                        htmlCuerpo);
                }
                catch (Exception ex)
                {
                    _log.LogWarning(ex, "SmtpEmailService falló para {Cliente}", nombre);
                }
            }
            else
            {
                _log.LogWarning("Sin SMTP o destinatario configurado, no se envía correo: {Asunto}", asunto);
            }

            // ====================== CAMPANA DE NOTIFICACIONES ======================
            string destinoCampana = (string)cli.usuario_responsable ?? "";
            if (notify != null && !string.IsNullOrWhiteSpace(destinoCampana))
            {
                // The bell counts as delivered when EnviarAsync completes without throwing.
                intentado = true;
                try
                {
                    var msgCampana = $"{nombre}: vence el {vence:dd/MM/yyyy} ({dias} días, horas {(horas <= 0 ? "sin bolsa" : $"{consumidas}/{horas}")})";
                    await notify.EnviarAsync(
                        destinoCampana,
                        "alerta_poliza",
                        asunto,
                        msgCampana,
                        $"/Soporte/Polizas?cliente={(int)cli.id}",
                        "warning",
                        "POLIZAS",
                        (int)cli.id);
                    notificado = true;
                }
                catch (Exception ex) { _log.LogWarning(ex, "Notificación campana falló para {Cliente}", nombre); }
            }

            // Si se intentó notificar y nada salió, NO marcamos para que se reintente
            if (intentado && !notificado)
            {
                _log.LogWarning("No se marca la alerta porque no se pudo notificar: {Asunto}", asunto);
                continue;
            }

            // This is reached when a channel succeeded or when neither was available. So with no
            // SMTP, no recipient and no responsible user, the key is stored without anyone being
            // notified. After a failed attempt this is skipped, and the same key is tried again
            // next run.
            await db.ExecuteAsync(@"
                UPDATE crm_polizas_alertas_enviadas SET clave = @clave, enviado_en = SYSDATETIME() WHERE id_cliente = @id;
                IF @@ROWCOUNT = 0
                    INSERT INTO crm_polizas_alertas_enviadas (id_cliente, clave, enviado_en) VALUES (@id, @clave, SYSDATETIME());
            ", new { id = (int)cli.id, clave });
        }

        // The count is of rows read, including rows that were skipped or not notified.
        _log.LogInformation("PolizasAlertService | corrida terminada | pólizas={Cnt}", clientes.Count);
    }

    /// <summary>
    /// The delay before the first run, and the wait between runs, which starts after a run
    /// finishes.
    /// </summary>
    private static readonly TimeSpan StartupDelay = TimeSpan.FromSeconds(20);
    private static readonly TimeSpan Interval = TimeSpan.FromMinutes(30);
}
