/*
 * Runs as a hosted background loop that, every cycle, finds licence incidencias, works out how
 * many days remain until each one expires, and alerts by email and in-app notification when a
 * reminder threshold is reached. ExecuteAsync waits briefly after start, then repeats RunOnceAsync
 * every Period while the CRM connection is available. RunOnceAsync reads each licence with its
 * last recorded alert, derives a key from the expiry date and threshold, and skips licences whose
 * key is unchanged. After a successful send it replaces the stored row, so the next cycle sees the
 * new key and does not repeat the alert.
 */
using System;
using System.Data;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Dapper;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Alertas
{
    public class LicenciasAlertService : BackgroundService
    {
        private readonly ILogger<LicenciasAlertService> _logger;
        /// <summary>
        /// Scoped services such as ICrmDbContext are resolved from a new scope each cycle rather
        /// than injected into this long-lived service.
        /// </summary>
        private readonly IServiceScopeFactory _scopes;
        private readonly IConfiguration _config;

        // intervalos
        private static readonly TimeSpan Startup = TimeSpan.FromSeconds(30);
        /// <summary>
        /// Counted from the end of one cycle, so cycles never overlap.
        /// </summary>
        private static readonly TimeSpan Period = TimeSpan.FromMinutes(30);

        // thresholds (en días)
        private static readonly int[] Thresholds = new[] { 7, 3, 1, 0 };

        public LicenciasAlertService(
            ILogger<LicenciasAlertService> logger,
            IServiceScopeFactory scopes,
            IConfiguration config)
        {
            _logger = logger;
            _scopes = scopes;
            _config = config;
        }

        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            _logger.LogInformation("LicenciasAlertService iniciado.");

            // If cancellation arrives during the start-up wait, the service ends without running a
            // cycle.
            try { await Task.Delay(Startup, stoppingToken); } catch (OperationCanceledException) { return; }

            while (!stoppingToken.IsCancellationRequested)
            {
                try
                {
                    using var scope = _scopes.CreateScope();
                    var crmCtx = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
                    // When there is no CRM connection the cycle is skipped silently and retried
                    // after Period.
                    if (crmCtx.HayConexionCrm)
                        await RunOnceAsync(stoppingToken);
                }
                catch (OperationCanceledException) { break; }
                catch (Exception ex)
                {
                    // Errors are logged and the loop continues, so one failing cycle does not stop
                    // later ones.
                    _logger.LogError(ex, "Error ejecutando ciclo de alertas de licencias.");
                }

                try { await Task.Delay(Period, stoppingToken); } catch (OperationCanceledException) { break; }
            }
        }

        // Devuelve el menor umbral que aún no se ha superado (null si faltan más días que el mayor umbral)
        internal static int? UmbralPara(int dias)
        {
            // Gives the smallest threshold that is at least dias, or null. For example, dias 2
            // matches 7 and then 3 but not 1, so it returns 3; dias -5 matches every threshold and
            // returns 0; dias 8 returns null.
            int? umbral = null;
            foreach (var t in Thresholds)
            {
                if (dias <= t)
                    umbral = t;
            }
            return umbral;
        }

        private async Task RunOnceAsync(CancellationToken ct)
        {
            using var scope = _scopes.CreateScope();
            var crm = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
            // Kept outside the try so the finally block can dispose it only if it was opened.
            IDbConnection? cn = null;

            try
            {
                cn = crm.OpenConnection();
                var automatico = await cn.ExecuteScalarAsync<int>(
                    "SELECT CategoriaIncidenciaId FROM dbo.CategoriasIncidencia WHERE Nombre=N'Licencias_AutomaticoExpiracion';");
                // Dapper gives 0 when no row is found, so without this category row the cycle does
                // nothing.
                if (automatico == 0) return;

                var categoriaId = await cn.ExecuteScalarAsync<int>(
                    "SELECT TOP(1) CategoriaIncidenciaId FROM dbo.CategoriasIncidencia WHERE Nombre=N'Licencias';");
                if (categoriaId == 0) { _logger.LogWarning("No se encontró la categoría 'Licencias'."); return; }

                // FIN is FechaAlta plus VigenciaEnDias and is null if either is null; the LEFT
                // JOIN leaves UltimoHit and UltimoEnvio null for licences never alerted.
                var datos = await cn.QueryAsync(@"
                    SELECT i.IncidenciaId, i.Empresa, i.TitularNombre,
                           CONVERT(nvarchar(50), i.ProductoId) AS Producto, i.Responsable,
                           DATEADD(DAY, i.VigenciaEnDias, i.FechaAlta) AS FIN,
                           a.Hit AS UltimoHit, a.FechaEnvio AS UltimoEnvio
                    FROM dbo.Incidencias i
                    LEFT JOIN dbo.LicenciaAlertasEnviadas a ON a.IncidenciaId = i.IncidenciaId
                    WHERE i.CategoriaIncidenciaId = (SELECT TOP(1) CategoriaIncidenciaId FROM dbo.CategoriasIncidencia WHERE Nombre=N'Licencias');");

                var lista = datos.ToList();

                // Cuenta FROM para las notificaciones internas
                INotificacionesService? notif = scope.ServiceProvider.GetService<INotificacionesService>();
                // Both services are optional, and a missing one only disables its channel.
                EnlaceComercialPro.Services.SmtpEmailService? smtpSvc = scope.ServiceProvider.GetService<SmtpEmailService>();
                int cuentaIdCliente = 0;
                if (smtpSvc != null)
                {
                    try
                    {
                        var cuentasCliente = await smtpSvc.GetAccountsAsync(null);
                        // Falls back to 0 when no account is active; 0 is later passed as a null
                        // account id.
                        cuentaIdCliente = cuentasCliente.FirstOrDefault(a => a.IsActive)?.AccountId ?? 0;
                    }
                    catch (Exception ex)
                    {
                        _logger.LogWarning("No se pudo obtener cuenta activa para email cliente: {Msg}", ex.Message);
                    }
                }

                // An empty result turns off the email channel for every licence.
                var emailToEmpresa = _config["Email:Destino"] ?? _config["App:AlertEmailTo"] ?? "";
                // Only calendar dates are compared, so the time of day does not change the day
                // count.
                var hoy = DateTime.UtcNow.Date;
                int enviados = 0;

                foreach (var r in lista)
                {
                    if (ct.IsCancellationRequested) break;

                    DateTime? fin = r.FIN;
                    if (fin == null) continue;

                    // Negative once expired; UmbralPara then always returns 0, so the key stays
                    // fixed and the expired alert is sent once.
                    int dias = (fin.Value.Date - hoy).Days;
                    int? umbral = UmbralPara(dias);
                    if (umbral == null) continue;

                    // The key changes when either the expiry date or the threshold changes, and
                    // either change triggers a new alert.
                    var hit = $"{fin.Value:yyyyMMdd}:{umbral.Value}";

                    // avisa solo si no existe este "hit"
                    string? ultimoHit = r.UltimoHit;
                    if (string.Equals(ultimoHit, hit, StringComparison.Ordinal)) continue;

                    // ya avisado en este mismo umbral (p.ej. cambió la fecha): solo se actualiza la clave
                    DateTime? ultimoEnvio = r.UltimoEnvio;
                    // Handles a moved expiry date that falls within the same threshold. If the
                    // last alert was sent 2 days before the new FIN, UmbralPara(2) is 3; if dias
                    // is now 3 the threshold is also 3, so only the key is updated and nothing is
                    // sent.
                    if (r.UltimoHit != null && ultimoEnvio.HasValue && UmbralPara((fin.Value.Date - ultimoEnvio.Value.Date).Days) == umbral)
                    {
                        await cn.ExecuteAsync(@"
                            UPDATE dbo.LicenciaAlertasEnviadas SET Hit=@clave
                             WHERE IncidenciaId=@id;",
                             new { id = (int)r.IncidenciaId, clave = hit });
                        continue;
                    }

                    bool enviado = false;
                    bool intentado = false;

                    // The negative, zero and positive cases give three different labels.
                    string estado = dias < 0 ? "Vencida" : (dias == 0 ? "Vence hoy" : "Próxima a vencer");
                    var subject = $"[Licencias] {estado} ({dias} días) - {(string)r.Empresa}";

                    // Record values are HTML-encoded before going into the body; red marks an
                    // expired licence and orange marks one that is close to expiry.
                    var cuerpo = string.Format(
                        "<p style=\"color:{0}\"><b>{1}</b></p>" +
                        "<p>Titular: {2}<br/>Empresa: {3}<br/>Producto: {4}</p>" +
                        "<p>Vencimiento: {5:dd/MM/yyyy} ({6} días) · Incidencia #{7}</p>",
                        dias < 0 ? "#c0392b" : "#e67e22",
                        estado,
                        WebUtility.HtmlEncode((string)r.TitularNombre ?? ""),
                        WebUtility.HtmlEncode((string)r.Empresa ?? ""),
                        WebUtility.HtmlEncode((string)r.Producto ?? "-"),
                        fin,
                        dias,
                        (object)r.IncidenciaId);

                    // --- Envío por email ---
                    if (smtpSvc != null && !string.IsNullOrWhiteSpace(emailToEmpresa))
                    {
                        // Records that a channel was tried, so a failure on every tried channel
                        // can be told apart from having no channel.
                        intentado = true;
                        try
                        {
                            int? cuentaId = cuentaIdCliente > 0 ? (int?)cuentaIdCliente : null;
                            // The send result is OR-ed in, so a send that returns false does not
                            // count as sent.
                            enviado |= await smtpSvc.EnviarConCuentaOSistemaAsync(
                                cuentaId,
                                emailToEmpresa,
                                subject,
                                cuerpo,
                                null,
                                null,
                                null,
                                false,
                                false);
                        }
                        catch (Exception exEmail)
                        {
                            _logger.LogError(exEmail, "Error enviando email de licencia para {Empresa}.", (string)r.Empresa);
                        }
                    }
                    else
                    {
                        // Logged for each licence that reaches a threshold while the email channel
                        // is unavailable.
                        _logger.LogWarning("Email no enviado (sin destino o cuenta configurada): {Asunto}", subject);
                    }

                    // --- Notificación en campana ---
                    string responsable = (string)r.Responsable ?? "";
                    if (notif != null && !string.IsNullOrWhiteSpace(responsable))
                    {
                        intentado = true;
                        try
                        {
                            var mensajeCampana = $"{(string)r.TitularNombre} · {(string)r.Empresa}: vence el {fin:dd/MM/yyyy} ({dias} días).";
                            await notif.EnviarAsync(
                                responsable,
                                "Licencia",
                                subject,
                                mensajeCampana,
                                $"/Incidencias/Detalle/{(int)r.IncidenciaId}",
                                "licencia",
                                "Warning",
                                (int)r.IncidenciaId);
                            // Set only if EnviarAsync completes without throwing.
                            enviado = true;
                        }
                        catch (Exception exCampana)
                        {
                            _logger.LogError(exCampana, "Error enviando notificación campana para {Empresa}.", (string)r.Empresa);
                        }
                    }

                    // Skipping the record leaves the old key in place, so the same alert is tried
                    // again next cycle. When neither channel was tried, this check does not apply
                    // and the alert is recorded.
                    if (intentado && !enviado)
                    {
                        _logger.LogWarning("Alerta de licencia no enviada: {Asunto}", subject);
                        continue;
                    }

                    // --- Registrar alerta enviada ---
                    await cn.ExecuteAsync(@"
                        DELETE FROM dbo.LicenciaAlertasEnviadas WHERE IncidenciaId=@id;
                        INSERT INTO dbo.LicenciaAlertasEnviadas(IncidenciaId, Hit, FechaEnvio)
                        VALUES(@id, @clave, SYSUTCDATETIME());",
                        new { id = (int)r.IncidenciaId, clave = hit });

                    // Counted only after the stored row was deleted and reinserted with the new
                    // key and current UTC time, so this code keeps one row per IncidenciaId.
                    enviados++;
                }

                // Also logged when the loop ended early on cancellation, with the count reached so
                // far.
                _logger.LogInformation("Ciclo alertas licencias OK. Enviados: {Sent}", enviados);
            }
            finally
            {
                // Runs on every exit path, including the early returns and exceptions.
                cn?.Dispose();
            }
        }
    }
}
