/*
 * Runs a hosted loop. On each tick it checks that the tenant has a CRM connection and then runs
 * four steps in a fixed order: recalculating ticket due dates, escalating overdue tickets, warning
 * before due dates, and retrying company links. Each step opens its own DI scope and SQL
 * connection, so the steps share no state beyond the settings read once in the constructor. Due
 * dates are refreshed first so that escalation and warnings compare against current values.
 * Escalation and warnings each write a system message into Soporte.ticketMensaje and notify the
 * assigned agent when one is set.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Sla;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;

/// <summary>
/// Worker que cada intervalo configurado revisa los tickets abiertos contra
/// el SLA (<see cref="ISlaPorClienteService"/>) y hace cuatro cosas:
///
///   1) Recalcula FechaVencimiento con el SLA por cliente y el calendario
///      laboral (<see cref="ISlaCalendarioService"/>).
///
///   2) Escalado automático: ticket ya vencido que todavía tiene
///      Nivel &lt; MaxNivel → bump de Nivel, mensaje de sistema y aviso al agente.
///
///   3) Aviso temprano: ticket próximo a vencer que aún no ha recibido aviso →
///      estampa AvisoEnviada, deja mensaje de sistema y notifica al agente.
///
///   4) Backfill empresa↔Soporte.
///
/// Un error en un tick se registra y no deja el worker muerto; se vuelve a
/// intentar en el siguiente tick.
/// </summary>
public class EscalacionAutomaticaService : BackgroundService
{
    /// <summary>
    /// Root provider; every step creates its own scope from it, so scoped services such as
    /// ICrmDbContext live only for that step.
    /// </summary>
    private readonly IServiceProvider sp;
    private readonly ILogger<EscalacionAutomaticaService> log;
    /// <summary>
    /// Pause between ticks, read from Sla:EscalacionCheckMinutes; a missing, unparsable or
    /// non-positive value falls back to 15 minutes.
    /// </summary>
    private readonly TimeSpan checkInterval;
    /// <summary>
    /// Upper bound for Nivel; tickets already at or above it are never escalated further. A missing
    /// or non-positive setting gives 4.
    /// </summary>
    private readonly int maxNivel;
    /// <summary>
    /// Warning window stored as a fraction of a day, not in hours; zero disables the warning step.
    /// </summary>
    private readonly double avisoHoras;

    public EscalacionAutomaticaService(IServiceProvider sp, IConfiguration cfg, ILogger<EscalacionAutomaticaService> log)
    {
        this.sp = sp;
        this.log = log;
        var mins = int.TryParse(cfg["Sla:EscalacionCheckMinutes"], out var m) && m > 0 ? m : 15;
        this.checkInterval = TimeSpan.FromMinutes(mins);
        this.maxNivel = int.TryParse(cfg["Sla:EscalacionMaxNivel"], out var mn) && mn > 0 ? mn : 4;
        var horas = int.TryParse(cfg["Sla:AvisoPreviaHoras"], out var h) ? h : 4;
        // Only 1 to 24 hours are accepted: 4 becomes 4/24 ≈ 0.1667 days, which the warning query
        // turns back into about 240 minutes by multiplying by 1440. A value such as 0 or 48 yields
        // 0 and turns warnings off, while an unparsable value uses 4.
        this.avisoHoras = horas is >= 1 and <= 24 ? horas / 24.0 : 0;
    }

    protected override async Task ExecuteAsync(CancellationToken ct)
    {
        log.LogInformation("[EscalacionAutomatica] arrancado (interval {Min} min).", checkInterval.TotalMinutes);

        // Tiempo de gracia antes del primer tick: dejar que el resto del API
        // (ApplyPendingMigrations, soporte service, etc.) termine de levantar.
        try { await Task.Delay(TimeSpan.FromSeconds(30), ct); } catch { }

        // If the service was stopped during the initial delay, that cancellation was swallowed,
        // and this condition then ends the method before any tick runs.
        while (!ct.IsCancellationRequested)
        {
            try
            {
                // Guard: solo correr si CRM está configurado. Tenants sin CRM
                // no tienen tablas Soporte.Ticket* y el poll solo llena logs
                // con "Invalid object name 'Soporte.Ticket'".
                using var scopeForGuard = sp.CreateScope();
                var crmForGuard = scopeForGuard.ServiceProvider.GetRequiredService<ICrmDbContext>();
                if (crmForGuard.HayConexionCrm)
                {
                    // Escalation and warnings both read FechaVencimiento, so it is refreshed
                    // first. An exception escaping any step lands in the catch below and skips the
                    // remaining steps of this tick.
                    await RecalcularVencimientosAsync(ct);
                    await ProcesarEscaladosAsync(ct);
                    if (avisoHoras > 0)
                        await ProcesarAvisosAsync(ct);
                    await BackfillEmpresaSoporteAsync(ct);
                }
            }
            catch (Exception ex)
            {
                // Catching every exception keeps the loop alive, and the same work is attempted
                // again after the next interval.
                log.LogError(ex, "[EscalacionAutomatica] error en tick");
            }

            // Cancellation during the wait is the normal shutdown path and ends the loop.
            try { await Task.Delay(checkInterval, ct); }
            catch (TaskCanceledException) { break; }
        }
    }

    /// <summary>
    /// Recalcula FechaVencimiento de los tickets vivos con el SLA por cliente y
    /// el calendario laboral. Solo actualiza los tickets cuya fecha guardada
    /// difiere en al menos un minuto de la recalculada.
    /// </summary>
    private async Task RecalcularVencimientosAsync(CancellationToken ct)
    {
        using var scope = sp.CreateScope();
        var crm = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
        var slaSvc = scope.ServiceProvider.GetRequiredService<ISlaPorClienteService>();
        var calendarioSvc = scope.ServiceProvider.GetRequiredService<ISlaCalendarioService>();

        using var conn = crm.OpenConnection();

        List<(int IdTicket, string Codigo, DateTime FechaCreacion, int MinutosOffset, DateTime? FechaVencimiento)> candidatos;
        try
        {
            // Loads every non-deleted ticket outside states 7 and 9 in one pass. A null
            // SlaMinutosOffset reads as 0, so the offset addition below is always defined.
            candidatos = (await conn.QueryAsync<(int IdTicket, string Codigo, DateTime FechaCreacion, int MinutosOffset, DateTime? FechaVencimiento)>(@"
                SELECT t.IdTicket, t.Codigo, t.FechaCreacion,
                       ISNULL(t.SlaMinutosOffset, 0) AS MinutosOffset,
                       t.FechaVencimiento
                FROM Soporte.ticket t
                WHERE t.Eliminado = 0
                  AND t.IdEstadoTicket NOT IN (7, 9)"))
                .ToList();
        }
        catch (Exception ex)
        {
            log.LogError(ex, "[EscalacionAutomatica] error leyendo tickets para recalcular vencimiento");
            // A failed read aborts only this step; the remaining steps of the tick still run.
            return;
        }

        int actualizados = 0;

        foreach (var c in candidatos)
        {
            if (ct.IsCancellationRequested) break;
            try
            {
                var sla = await slaSvc.CalcularPorTicketAsync(c.IdTicket, c.Codigo);
                // The due date comes from the creation time plus the client's resolution minutes
                // counted over the working calendar. The ticket's own offset is added on top
                // afterwards.
                var vencimiento = await calendarioSvc.VencimientoAsync(c.FechaCreacion, sla.MinutosResolucion);
                var vencimientoNuevo = vencimiento.AddMinutes(c.MinutosOffset);

                // Differences under one minute are ignored so rows are not rewritten for rounding
                // noise: a stored 10:00:30 against a computed 10:01:00 differs by 0.5 min and is
                // skipped. A null stored date is always written.
                if (c.FechaVencimiento.HasValue
                    && Math.Abs((vencimientoNuevo - c.FechaVencimiento.Value).TotalMinutes) < 1.0)
                    continue;

                var rows = await conn.ExecuteAsync(
                    "UPDATE Soporte.ticket SET FechaVencimiento = @nuevo, FechaActualizacion = SYSDATETIME() WHERE IdTicket = @id",
                    new { nuevo = vencimientoNuevo, id = c.IdTicket });
                if (rows > 0)
                    actualizados++;
            }
            catch (Exception ex)
            {
                // A failure on one ticket is logged, and the loop continues with the next ticket.
                log.LogError(ex, "[EscalacionAutomatica] fallo recálculo de vencimiento ticket {Id}", c.IdTicket);
            }
        }

        if (actualizados > 0)
            log.LogInformation("[EscalacionAutomatica] {N} vencimientos recalculados.", actualizados);
    }

    /// <summary>
    /// Backfill empresa↔Soporte: la vinculación se materializa asíncrona al
    /// insertar la empresa, pero si ocurre un fallo transitorio (ej. BD parcial,
    /// deadlock) queda pendiente. Este paso corre BackfillAsync para reintentar
    /// las empresas que quedaron sin vincular.
    /// </summary>
    private async Task BackfillEmpresaSoporteAsync(CancellationToken ct)
    {
        if (ct.IsCancellationRequested) return;
        try
        {
            using var scope = sp.CreateScope();
            // The returned count is companies attempted, not necessarily companies linked.
            var backfiller = scope.ServiceProvider.GetRequiredService<EnlaceComercialPro.Modulos.Crm.Servicios.Empresas.IEmpresaLinkBackfiller>();
            var processed = await backfiller.BackfillAsync();
            if (processed > 0)
                log.LogInformation("[EmpresaSoporte] backfill: {N} empresas intentadas", processed);
        }
        catch (Exception ex)
        {
            // Logged as a warning and swallowed, so a backfill failure never reaches the tick's
            // error handler.
            log.LogWarning(ex, "[EmpresaSoporte] backfill error (no crítico, reintenta en próxima pasada)");
        }
    }

    /// <summary>
    /// Tickets vivos (no cerrados/resueltos) próximos a vencer con
    /// AvisoEnviada = 0 → estampa la bandera, deja mensaje de sistema y
    /// notifica al agente asignado.
    /// </summary>
    private async Task ProcesarAvisosAsync(CancellationToken ct)
    {
        using var scope = sp.CreateScope();
        var crm = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
        var notifSvc = scope.ServiceProvider.GetRequiredService<INotificacionesService>();

        using var conn = crm.OpenConnection();

        // ROWLOCK + UPDLOCK + READPAST: defensa contra ticks concurrentes. Si dos
        // workers corren al mismo tiempo y ambos querían el mismo ticket, con
        // READPAST el segundo salta la fila ya bloqueada en lugar de procesarla
        // doble. El INSERT después filtra IF NOT EXISTS como defensa adicional.
        IEnumerable<(int IdTicket, string IdAgente, int MinutosRestantes)> candidatos;
        try
        {
            // Selects tickets whose due date lies in the window (now, now + avisoHoras·1440
            // minutes]; tickets that are already overdue are left to escalation. A null
            // AvisoEnviada counts as not yet warned.
            candidatos = await conn.QueryAsync<(int IdTicket, string IdAgente, int MinutosRestantes)>(@"
                SELECT t.IdTicket,
                       CAST(t.IdAgenteSoporte AS NVARCHAR(64)) AS IdAgente,
                       DATEDIFF(MINUTE, GETDATE(), t.FechaVencimiento) AS MinutosRestantes
                FROM Soporte.ticket t WITH (ROWLOCK, UPDLOCK, READPAST)
                WHERE t.Eliminado = 0
                  AND t.IdEstadoTicket NOT IN (7, 9)
                  AND (t.AvisoEnviada = 0 OR t.AvisoEnviada IS NULL)
                  AND t.FechaVencimiento IS NOT NULL
                  AND t.FechaVencimiento <= DATEADD(MINUTE, CAST(@pct * 1440 AS INT), GETDATE())
                  AND t.FechaVencimiento > GETDATE()",
                new { pct = avisoHoras });
        }
        catch (Exception ex)
        {
            log.LogError(ex, "[EscalacionAutomatica] error leyendo tickets próximos a vencer");
            return;
        }

        int avisados = 0;

        foreach (var c in candidatos)
        {
            if (ct.IsCancellationRequested) break;

            // Estampa la bandera para evitar que un tick concurrente procese
            // también el ticket (idempotencia).
            var rows = await conn.ExecuteAsync(
                "UPDATE Soporte.ticket SET AvisoEnviada = 1 WHERE IdTicket = @id AND (AvisoEnviada = 0 OR AvisoEnviada IS NULL)",
                new { id = c.IdTicket });
            if (rows == 0) continue; // otro worker ganó la carrera

            // DATEDIFF counts minute boundaries, and the window keeps the value at zero or above.
            // So 135 renders as "2 h 15 min" and 45 as "45 min".
            int horas = c.MinutosRestantes / 60;
            int minutos = c.MinutosRestantes % 60;
            string restante = horas <= 0 ? $"{minutos} min" : $"{horas} h {minutos} min";

            // The message is inserted only if no warning message for this ticket was written in
            // the last 60 minutes, matched by text prefix. The prefix in @cuerpo must stay in step
            // with the LIKE pattern.
            await conn.ExecuteAsync(@"
                IF NOT EXISTS (
                    SELECT 1 FROM Soporte.ticketMensaje
                    WHERE IdTicket = @id AND EsSistema = 1
                      AND Mensaje LIKE 'Aviso de vencimiento próximo%'
                      AND FechaCreacion > DATEADD(MINUTE, -60, SYSDATETIME())
                )
                INSERT INTO Soporte.ticketMensaje (IdTicket, IdAutor, EsCliente, EsSistema, Mensaje)
                VALUES (@id, NULL, 0, 1, @cuerpo)",
                new { id = c.IdTicket, cuerpo = "Aviso de vencimiento próximo — el ticket vence en " + restante + "." });

            // Tickets with no assigned agent still get the flag and the system message, just no
            // notification. A failed notification is logged and does not undo the flag.
            if (!string.IsNullOrWhiteSpace(c.IdAgente))
            {
                try
                {
                    await notifSvc.EnviarAsync(
                        c.IdAgente,
                        "Ticket próximo a vencer",
                        $"El ticket #{c.IdTicket} vence en {restante}.",
                        $"Ticket #{c.IdTicket}: quedan {restante} para el vencimiento del SLA.",
                        $"/python/ticket_detalle?idticket={c.IdTicket}",
                        "soporte",
                        "pedido",
                        c.IdTicket);
                }
                catch (Exception ex)
                {
                    log.LogError(ex, "[EscalacionAutomatica] fallo aviso para ticket {Id}", c.IdTicket);
                }
            }

            // Counted once the flag is stamped, whether or not the agent was notified.
            avisados++;
        }

        if (avisados > 0)
            log.LogInformation("[EscalacionAutomatica] {N} avisos de vencimiento enviados.", avisados);
    }

    /// <summary>
    /// Tickets vencidos (FechaVencimiento &lt; NOW) con Nivel &lt; maxNivel y
    /// estado abierto → bump del Nivel, mensaje de sistema y notificación al
    /// agente asignado.
    /// </summary>
    private async Task ProcesarEscaladosAsync(CancellationToken ct)
    {
        using var scope = sp.CreateScope();
        var crm = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
        var notifSvc = scope.ServiceProvider.GetRequiredService<INotificacionesService>();

        using var conn = crm.OpenConnection();

        // Ídem aviso: ROWLOCK + UPDLOCK + READPAST. Tick concurrente cambia de ticket
        // sin que el del otro worker se re-escale a doble nivel.
        var candidatos = await conn.QueryAsync<(int IdTicket, int Nivel, string IdAgente)>(@"
            SELECT t.IdTicket,
                   ISNULL(t.Nivel, 1) AS Nivel,
                   CAST(t.IdAgenteSoporte AS NVARCHAR(64)) AS IdAgente
            FROM Soporte.ticket t WITH (ROWLOCK, UPDLOCK, READPAST)
            WHERE t.Eliminado = 0
              AND t.IdEstadoTicket NOT IN (7, 9)
              AND ISNULL(t.Nivel, 1) < @dwell
              AND t.FechaVencimiento IS NOT NULL
              AND t.FechaVencimiento < GETDATE()
            ORDER BY t.FechaVencimiento",
            new { dwell = maxNivel });

        int escalados = 0;

        foreach (var c in candidatos)
        {
            if (ct.IsCancellationRequested) break;

            // Escalation moves one level per tick. Because the ticket stays overdue, a level-1
            // ticket reaches the default maxNivel of 4 after three ticks (about 45 minutes at the
            // default interval) and then drops out of the query.
            int nivelNuevo = c.Nivel + 1;

            // Only Nivel and FechaActualizacion change; FechaVencimiento is left as is, which
            // keeps the ticket eligible on the next tick until it reaches maxNivel.
            await conn.ExecuteAsync(
                "UPDATE Soporte.ticket SET Nivel = @nivel, FechaActualizacion = SYSDATETIME() WHERE IdTicket = @id",
                new { id = c.IdTicket, nivel = nivelNuevo });

            // The system message records both the old and the new level, so the ticket history
            // shows each step.
            await conn.ExecuteAsync(@"
                INSERT INTO Soporte.ticketMensaje (IdTicket, IdAutor, EsCliente, EsSistema, Mensaje)
                VALUES (@id, NULL, 0, 1, @cuerpo)",
                new { id = c.IdTicket, cuerpo = $"Ticket escalado del nivel {c.Nivel} al nivel {nivelNuevo} por incumplimiento del SLA (escalamiento automático)." });

            // Notification is best effort: a failure is logged, and the escalation already written
            // stays in place.
            if (!string.IsNullOrWhiteSpace(c.IdAgente))
            {
                try
                {
                    await notifSvc.EnviarAsync(
                        c.IdAgente,
                        "Ticket escalado",
                        $"El ticket #{c.IdTicket} fue escalado al nivel {nivelNuevo}",
                        $"Escalamiento automático por SLA vencido: nivel {c.Nivel} → {nivelNuevo}.",
                        $"/python/ticket_detalle?idticket={c.IdTicket}",
                        "soporte",
                        "pedido",
                        c.IdTicket);
                }
                catch (Exception ex)
                {
                    log.LogError(ex, "[EscalacionAutomatica] fallo notificación de escalado ticket {Id}", c.IdTicket);
                }
            }

            escalados++;
        }

        if (escalados > 0)
            log.LogInformation("[EscalacionAutomatica] {N} tickets escalados.", escalados);
    }
}
