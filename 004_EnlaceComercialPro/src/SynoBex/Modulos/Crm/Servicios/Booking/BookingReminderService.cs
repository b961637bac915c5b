/*
 * Runs a hosted background loop that, after a one-minute start-up wait and then every three
 * minutes, checks that the appointment table and its reminder flag column exist. It then selects
 * confirmed, unflagged appointments starting within the next fifteen minutes whose calendar is
 * active. It sends each a reminder through the booking notification service and sets the flag.
 * Each cycle gets its own DI scope and a single open connection. Failures are logged without
 * stopping the loop.
 */
using EnlaceComercialPro.Services.Crm;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Datos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Booking;

/// <summary>
/// Background worker de recordatorios de citas.
/// En cada ciclo busca CitasEnlace confirmadas (EstadoId=2) cuyo HorarioInicio cae dentro de la
/// ventana futura de minutos y que tienen ReminderEnviado=0. Cada una recibe el recordatorio y
/// queda marcada en la fila, asi un reinicio del servicio nunca reenvia un recordatorio y el
/// SELECT siempre recoge lo que no se hizo.
/// </summary>
public class BookingReminderService : BackgroundService
{
    private readonly ILogger<BookingReminderService> _logger;
    /// <summary>
    /// Used to create a fresh DI scope per cycle, so resolved services such as the database context
    /// live only for that cycle.
    /// </summary>
    private readonly IServiceScopeFactory _scopes;

    // espera inicial antes del primer ciclo.
    private static readonly TimeSpan _esperaInicial = TimeSpan.FromMinutes(1);

    // espera entre un ciclo y el siguiente.
    private static readonly TimeSpan _intervaloCiclo = TimeSpan.FromMinutes(3);

    public BookingReminderService(
        ILogger<BookingReminderService> logger,
        IServiceScopeFactory scopes)
    {
        _logger = logger;
        _scopes = scopes;
    }

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        _logger.LogInformation("[BOOKING-REMINDER] service iniciado");

        // If stopping is requested during the initial wait, the method returns before any cycle
        // runs.
        try { await Task.Delay(_esperaInicial, stoppingToken); }
        catch (OperationCanceledException) { return; }

        while (!stoppingToken.IsCancellationRequested)
        {
            try
            {
                // This scope serves only the connection check; ProcesarRecordatoriosAsync opens
                // its own scope for the real work.
                using var scope = _scopes.CreateScope();
                var crmDb = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();

                if (crmDb.HayConexionCrm)
                {
                    await ProcesarRecordatoriosAsync(stoppingToken);
                }
            }
            catch (OperationCanceledException) { break; }
            catch (Exception ex)
            {
                // Any non-cancellation error ends only the current cycle, and the loop goes on to
                // the next wait.
                _logger.LogError(ex, "[BOOKING-REMINDER] ciclo fallo");
            }

            // The wait starts after the cycle finishes, so cycles start three minutes plus
            // processing time apart.
            try { await Task.Delay(_intervaloCiclo, stoppingToken); }
            catch (OperationCanceledException) { break; }
        }
    }

    // Resuelve por ciclo el servicio de notificaciones Booking. Si el despacho no se confirma,
    // la cita queda pendiente y se reintenta al siguiente ciclo.
    [System.Diagnostics.CodeAnalysis.SuppressMessage("Security", "CA2100:SQL seguro", Justification = "El SQL es metadata estatica embebida sin parametros del usuario.")]
    private async Task ProcesarRecordatoriosAsync(CancellationToken ct)
    {
        using var scope = _scopes.CreateScope();
        var crmDb = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
        // One connection carries the schema checks, the selection and every flag update of the
        // cycle.
        using var db = crmDb.OpenConnection();

        // 1. la tabla de citas debe existir.
        const string sqlTabla = """
            SELECT CASE WHEN OBJECT_ID('dbo.CitasEnlace', 'U') IS NULL THEN 0 ELSE 1 END;
            """;
        // A missing table ends the cycle quietly, with no log entry.
        if (await db.ExecuteScalarAsync<int>(sqlTabla) == 0)
        {
            return;
        }

        // 2. el flag persistente ReminderEnviado debe existir.
        const string sqlColumna = """
            SELECT COUNT(1) FROM sys.columns
            WHERE object_id = OBJECT_ID('dbo.CitasEnlace') AND name = 'ReminderEnviado';
            """;
        if (await db.ExecuteScalarAsync<int>(sqlColumna) == 0)
        {
            _logger.LogWarning("[BOOKING-REMINDER] columna ReminderEnviado ausente en dbo.CitasEnlace; se omite el ciclo");
            return;
        }

        // EstadoId=2 confirmada activa. ISNULL(AgendaId,1) conserva el fallback a la Agenda
        // por defecto para filas historicas que pudieran traer AgendaId NULL.
        const string sqlPend = """
            SELECT ce.CitaId FROM dbo.CitasEnlace ce
            WHERE ce.EstadoId = 2 AND ce.ReminderEnviado = 0
              AND ce.HorarioInicio BETWEEN SYSDATETIME()
                AND DATEADD(MINUTE, 15, SYSDATETIME())
              AND EXISTS (
                  SELECT 1 FROM dbo.Agendas ag
                  WHERE ag.AgendaId = ISNULL(ce.AgendaId, 1) AND ag.EsActiva = 1);
            """;
        // At 10:00 the window is 10:00 to 10:15 inclusive, so each appointment stays eligible
        // across several three-minute cycles. Only the flag keeps it from being picked twice.
        var pendientes = (await db.QueryAsync<int>(sqlPend)).ToList();

        if (pendientes.Count == 0)
        {
            _logger.LogDebug("[BOOKING-REMINDER] sin recordatorios pendientes (agenda inactiva o sin citas en ventana)");
            return;
        }

        // se resuelve una vez por ciclo.
        var notifService = scope.ServiceProvider.GetService<IBookingNotificacionesService>();

        int enviados = 0;
        foreach (var citaId in pendientes)
        {
            // Cancellation stops between appointments, and the ones not yet reached keep the flag
            // at 0.
            if (ct.IsCancellationRequested) break;

            if (notifService is not null)
            {
                var (ok, msg) = await notifService.EnviarRecordatorioAsync(citaId);

                if (!ok)
                {
                    _logger.LogWarning(
                        "[BOOKING-REMINDER] despacho no confirmado cita={CitaId}: {Razon} (cita queda pendiente al siguiente ciclo)",
                        citaId, msg);
                    // Skipping the update leaves ReminderEnviado at 0, so the next cycle selects
                    // the appointment again while it is still inside the window.
                    continue;
                }
            }

            // This is reached only when dispatch reported success or no notification service was
            // resolved.
            await db.ExecuteAsync(
                "UPDATE dbo.CitasEnlace SET ReminderEnviado=1 WHERE CitaId=@Id;", new { id = citaId });
            enviados++;
        }

        // The count covers only flagged appointments, not those skipped after an unconfirmed
        // dispatch.
        _logger.LogInformation("[BOOKING-REMINDER] ciclo OK, {Enviados} enviados", enviados);
    }
}
