using Dapper;

namespace SynoBex.Services.Crm.HelpDesk;

/// <summary>
/// Worker que cada N minutos recorre tickets con SLA vencido y que NO han
/// alcanzado el nivel máximo (4), subiéndolos al siguiente nivel y
/// registrando la escalación como mensaje de sistema.
///
/// Reglas:
///  - Sólo procesa tickets en estado activo (no CERRADO/RESUELTO/CANCELADO).
///  - Sólo escala si SLA_Vencimiento existe y ya pasó.
///  - Sólo escala hasta nivel 4 (tope). Tickets en N4 quedan estables.
///  - Cada escalación queda registrada como mensaje INTERNO con remitente
///    "SYSTEM" para que los técnicos lo vean en el historial.
/// </summary>
public class EscalacionAutomaticaService : BackgroundService
{
    private readonly IServiceProvider _sp;
    private readonly ILogger<EscalacionAutomaticaService> _log;
    private readonly TimeSpan _intervalo;

    public EscalacionAutomaticaService(
        IServiceProvider sp,
        IConfiguration cfg,
        ILogger<EscalacionAutomaticaService> log)
    {
        _sp = sp;
        _log = log;
        // A missing, non-numeric, zero or negative setting gives 15 minutes.
        var minutos = int.TryParse(cfg["AppSettings:CrmEscalacionIntervaloMinutos"], out var m) && m > 0 ? m : 15;
        _intervalo = TimeSpan.FromMinutes(minutos);
    }

    protected override async Task ExecuteAsync(CancellationToken ct)
    {
        _log.LogInformation("CRM EscalacionAutomatica iniciado. Intervalo: {Min} min", _intervalo.TotalMinutes);

        // Pequeño delay inicial para no competir con el arranque.
        try { await Task.Delay(TimeSpan.FromMinutes(2), ct); }
        catch { return; }

        // A failed pass is logged and the loop continues. Cancellation during the wait ends the
        // loop.
        while (!ct.IsCancellationRequested)
        {
            try { await PasadaAsync(ct); }
            catch (Exception ex) { _log.LogError(ex, "Pasada de escalación falló"); }

            try { await Task.Delay(_intervalo, ct); }
            catch { break; }
        }
    }

    private async Task PasadaAsync(CancellationToken ct)
    {
        // A new scope is created for each pass, so the context is released at the end of the pass
        // instead of living as long as the worker.
        using var scope = _sp.CreateScope();
        var db = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
        using var c = db.OpenConnection();

        // A null Nivel counts as 1. The update does not touch SLA_Vencimiento, so a ticket that
        // stays overdue rises one level per pass. With a 15 minute interval, an N1 ticket reaches
        // N4 within three passes and then drops out.
        var candidatos = await c.QueryAsync<(int IdTicket, int Nivel, string? AsignadoA)>(@"
                SELECT IdTicket, ISNULL(Nivel, 1) AS Nivel, AsignadoA
                FROM ECRMP_HelpDesk_Tickets
                WHERE Estado NOT IN ('CERRADO','RESUELTO','CANCELADO')
                  AND ISNULL(Nivel, 1) < 4
                  AND SLA_Vencimiento IS NOT NULL
                  AND SLA_Vencimiento < GETDATE()");

        var subidos = 0;
        foreach (var t in candidatos)
        {
            // Cancellation stops the pass between tickets. Tickets already raised keep their new
            // level and message.
            if (ct.IsCancellationRequested) break;

            var nuevoNivel = t.Nivel + 1;
            await c.ExecuteAsync(@"
                    UPDATE ECRMP_HelpDesk_Tickets
                       SET Nivel = @nivel,
                           NivelEscaladoEn = GETUTCDATE(),
                           EscalacionesCount = ISNULL(EscalacionesCount, 0) + 1
                     WHERE IdTicket = @id",
                new { id = t.IdTicket, nivel = nuevoNivel });

            // The message records the old and new level, for example N2 → N3.
            await c.ExecuteAsync(@"
                    INSERT INTO ECRMP_HelpDesk_Mensajes
                        (IdTicket, Remitente, Cuerpo, Interno, FechaCreacion)
                    VALUES
                        (@id, 'SYSTEM', @cuerpo, 1, GETDATE())",
                new
                {
                    id = t.IdTicket,
                    cuerpo = $"⚠\uFE0F Auto-escalado por SLA vencido: N{t.Nivel} → N{nuevoNivel}.",
                });

            subidos++;
        }

        if (subidos > 0)
            _log.LogInformation("CRM Escalación: {N} tickets subieron de nivel", subidos);
    }
}
