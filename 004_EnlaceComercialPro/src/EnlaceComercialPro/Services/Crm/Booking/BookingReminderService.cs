/*
 * Runs a background loop that waits three minutes after startup and then scans once an hour. Each
 * scan finds confirmed bookings that start 20 to 28 hours after the database's current time and
 * are not yet flagged as reminded. It asks the notification service to send a reminder for each
 * one and then sets the flag. Every scan creates its own DI scope and connection, so the scoped
 * context and notification service live only for that cycle. Errors other than cancellation are
 * logged and the loop carries on to the next cycle.
 */
using Dapper;

namespace EnlaceComercialPro.Services.Crm.Booking;

/// <summary>
/// Envía un recordatorio por email ~24h antes de cada reserva CONFIRMADA.
/// BackgroundService singleton que crea un scope por ciclo (DB + el servicio de recordatorio son scoped).
/// Marca Recordatorio24hEnviado=1 para no duplicar.
/// </summary>
public class BookingReminderService : BackgroundService
{
    private static readonly TimeSpan ArranqueDelay = TimeSpan.FromMinutes(3);
    private static readonly TimeSpan Ciclo = TimeSpan.FromHours(1);

    private readonly ILogger<BookingReminderService> _logger;
    private readonly IServiceScopeFactory _scopes;

    public BookingReminderService(ILogger<BookingReminderService> logger, IServiceScopeFactory scopes)
    {
        _logger = logger;
        _scopes = scopes;
    }

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        _logger.LogInformation("BookingReminderService iniciado.");
        // If cancellation arrives during the startup wait, the service ends quietly and never runs
        // a scan.
        try { await Task.Delay(ArranqueDelay, stoppingToken); } catch (OperationCanceledException) { return; }

        while (!stoppingToken.IsCancellationRequested)
        {
            try { await EscanearAsync(stoppingToken); }
            catch (OperationCanceledException) { break; }
            catch (Exception ex) { _logger.LogError(ex, "Error en BookingReminderService"); }

            // The hour is counted after a scan finishes, so scans start an hour plus the scan's
            // own duration apart.
            try { await Task.Delay(Ciclo, stoppingToken); } catch (OperationCanceledException) { break; }
        }
    }

    private async Task EscanearAsync(CancellationToken ct)
    {
        using var scope = _scopes.CreateScope();
        var db = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
        using var c = db.OpenConnection();

        // Tabla ausente? No hay nada que recordar todavía.
        const string tablaSql = "SELECT COUNT(*) FROM sys.objects WHERE name='ECRMP_BookingReservas' AND type='U'";
        var existe = await c.ExecuteScalarAsync<int>(tablaSql);
        if (existe == 0) return;

        // Defensa: si no existiera la columna, la añadimos.
        const string colSql = @"
                IF COL_LENGTH('ECRMP_BookingReservas', 'Recordatorio24hEnviado') IS NULL
                    ALTER TABLE ECRMP_BookingReservas ADD Recordatorio24hEnviado BIT NOT NULL CONSTRAINT DF_BR_Rem24 DEFAULT(0);";
        await c.ExecuteAsync(colSql);

        // PENDIENTE de recordar: CONFIRMADAS, que empiezan entre 20h y 28h desde ahora, y aún no recordadas.
        const string pendientesSql = @"
                SELECT IdReserva FROM ECRMP_BookingReservas
                WHERE Estado = 'CONFIRMADA'
                  AND Recordatorio24hEnviado = 0
                  AND FechaInicio BETWEEN DATEADD(HOUR, 20, GETDATE()) AND DATEADD(HOUR, 28, GETDATE())";
        // The 8-hour window is wider than the hourly cycle, so a booking stays eligible across
        // several scans and the flag is what stops repeats. For example, a booking tomorrow at
        // 10:00 matches any scan run between 06:00 and 14:00 today.
        var pendientes = (await c.QueryAsync<int>(pendientesSql)).ToList();
        if (pendientes.Count == 0)
        {
            _logger.LogDebug("BookingReminderService: 0 reservas a recordar.");
            return;
        }

        // GetService returns null when no notification service is registered. In that case the
        // loop still flags every pending booking without sending anything.
        var notif = scope.ServiceProvider.GetService<IBookingNotificacionesService>();
        var hechos = 0;
        foreach (var idReserva in pendientes)
        {
            // Bookings not reached before cancellation stay unflagged, and a later scan picks them
            // up if they are still inside the window.
            if (ct.IsCancellationRequested) break;

            if (notif != null)
            {
                var (ok, err) = await notif.EnviarRecordatorioAsync(idReserva);
                if (!ok) _logger.LogWarning("Recordatorio reserva {Id} falló: {Err}", idReserva, err);
            }

            // The flag is set whether or not the send succeeded. A failed reminder is therefore
            // logged once and not attempted again in later scans.
            await c.ExecuteAsync("UPDATE ECRMP_BookingReservas SET Recordatorio24hEnviado = 1 WHERE IdReserva = @id", new { id = idReserva });
            hechos++;
        }

        _logger.LogInformation("BookingReminderService: {N} recordatorios procesados.", hechos);
    }
}
