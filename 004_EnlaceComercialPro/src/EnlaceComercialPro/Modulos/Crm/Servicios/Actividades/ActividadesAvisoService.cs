/*
 * Sends each agent with pending CRM activities one notification counting those due today and
 * overdue, once per local day after 06:00. ExecuteAsync waits two minutes, then wakes hourly. The
 * in-memory _ultimaEjecucion stops a second run the same day within this process. The query's
 * PUSH_LOG filter skips agents who already have a row of this type dated today. Each run takes a
 * fresh DI scope for the database context and notification service.
 */
using EnlaceComercialPro.Services.Crm;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Actividades;

/// <summary>Aviso diario en la PWA de la agenda del dia: por cada agente activo con
/// actividades pendientes HOY, le da un aviso (con el resumen "Tenés N actividades hoy")
/// sin haber abierto el CRM. Idempotente: 1 aviso por agente por dia en PUSH_LOG.
/// La pagina del CRM sigue mostrando la lista completa; el aviso es un resumen rapido.</summary>
public class ActividadesAvisoService : BackgroundService
{
    /// <summary>
    /// Used both as the notification type sent and as the PUSH_LOG type filtered on, so changing it
    /// restarts the per-day exclusion.
    /// </summary>
    public const string Tipo = "ACTIVIDADES_DIA";
    private static readonly TimeSpan RetardoInicial = TimeSpan.FromMinutes(2);
    private static readonly TimeSpan Intervalo = TimeSpan.FromMinutes(60);
    private static readonly TimeSpan HoraAviso = TimeSpan.FromHours(6);

    private readonly IServiceScopeFactory _scopes;
    private readonly ILogger<ActividadesAvisoService> _log;
    private DateTime _ultimaEjecucion = DateTime.MinValue;

    public ActividadesAvisoService(IServiceScopeFactory scopes, ILogger<ActividadesAvisoService> log)
    { _scopes = scopes; _log = log; }

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        try { await Task.Delay(RetardoInicial, stoppingToken); }
        catch (OperationCanceledException) { return; }

        while (!stoppingToken.IsCancellationRequested)
        {
            // Ticks before 06:00 do nothing; the run happens on the first hourly tick at or after
            // 06:00, so up to an hour later depending on when the service started.
            if (DateTime.Now.TimeOfDay >= HoraAviso)
            {
                try
                {
                    using var scope = _scopes.CreateScope();
                    var crm = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
                    // The day is marked only after AvisarAsync completes. If there is no CRM
                    // connection or the run throws, the next hourly tick tries again that day.
                    if (crm.HayConexionCrm && _ultimaEjecucion < DateTime.Today)
                    {
                        await AvisarAsync(scope.ServiceProvider, crm);
                        _ultimaEjecucion = DateTime.Today;
                    }
                }
                catch (Exception ex) { _log.LogError(ex, "[ActividadesAviso] ciclo diario"); }
            }
            try { await Task.Delay(Intervalo, stoppingToken); }
            catch (OperationCanceledException) { break; }
        }
    }

    private async Task AvisarAsync(IServiceProvider sp, ICrmDbContext crm)
    {
        var notifs = sp.GetRequiredService<INotificacionesService>();
        using var cn = crm.OpenConnection();
        // Dates are compared after CAST to DATE: an activity due yesterday counts as overdue,
        // today's as due, and future ones in neither column.
        var filas = (await cn.QueryAsync<(string Email, int Hoy, int Vencidas)>(@"
            SELECT a.Agente,
                   SUM(CASE WHEN a.FechaVencimiento = CAST(GETDATE() AS DATE) THEN 1 ELSE 0 END) AS Hoy,
                   SUM(CASE WHEN a.FechaVencimiento < CAST(GETDATE() AS DATE) THEN 1 ELSE 0 END) AS Vencidas
            FROM dbo.tbCrm_Actividades a
            WHERE a.Estado = 'Pendiente' AND a.FechaVencimiento IS NOT NULL
                  AND a.Agente IS NOT NULL AND a.Agente <> ''
                  AND NOT EXISTS (SELECT 1 FROM dbo.PUSH_LOG p
                                  WHERE p.Email = a.Agente AND p.Tipo = @tipo
                                        AND CAST(p.Fecha AS DATE) = CAST(GETDATE() AS DATE))
            GROUP BY a.Agente",
            new { tipo = Tipo })).ToList();

        foreach (var f in filas)
        {
            // An agent whose pending activities are all in the future returns Hoy=0 and Vencidas=0
            // and gets no notice.
            if (f.Hoy + f.Vencidas <= 0) continue;
            string cuerpo;
            // Hoy=3, Vencidas=2 gives "Tenés 3 para hoy y 2 vencida(s)"; Hoy=0, Vencidas=4 gives
            // "Tenés 4 vencida(s) en tu agenda del CRM."
            if (f.Hoy <= 0)
                cuerpo = $"Tenés {f.Vencidas} vencida(s) en tu agenda del CRM.";
            else
                cuerpo = $"Tenés {f.Hoy} para hoy" + (f.Vencidas <= 0 ? "" : $" y {f.Vencidas} vencida(s)");
            var titulo = "Agenda del CRM";
            try
            {
                // A failed send is logged and the loop moves on to the remaining agents.
                await notifs.EnviarAsync(f.Email, Tipo, cuerpo, titulo, "/Crm/Actividades",
                    f.Hoy > 0 ? "Mirá cuáles son y tachá lo que ya hiciste." : "No las dejes colgadas, ponete al día.",
                    "crm", null);
            }
            catch (Exception ex) { _log.LogError(ex, "[ActividadesAviso] enviar aviso"); }
        }
        // Counts every row returned, including rows skipped above and sends that failed.
        if (filas.Count > 0)
            _log.LogInformation("[ActividadesAviso] avisos de la agenda a {N} agente(s)", filas.Count);
    }
}
