/*
 * Tracks the time agents spend on tickets in a log table. Each row is a running timer (start set,
 * no end, no manual minutes), a stopped timer, or a manual entry carrying its own minute count.
 * Starting a timer is idempotent per ticket and agent, because an open timer is returned instead
 * of creating a second one, and stopping closes the open timers for that pair. Listing computes
 * each row's minutes in SQL and reads ticket totals from a database view. All stored timestamps
 * are UTC.
 */
using Dapper;
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Tiempo;

public class TiempoService : ITiempoService
{
    private readonly ICrmDbContext _db;
    public TiempoService(ICrmDbContext db) => _db = db;

    public async Task<IReadOnlyList<TipoActividadItem>> ListarTiposAsync()
    {
        using var c = _db.OpenConnection();
        return (await c.QueryAsync<TipoActividadItem>(@"
                SELECT Codigo, Nombre, Icono, Color
                FROM ECRMP_HelpDesk_TipoActividad
                WHERE Activa = 1
                ORDER BY Orden, Nombre")).ToList();
    }

    public async Task<(IReadOnlyList<TiempoLogItem> Logs, TiempoTotalTicket Total)> ListarPorTicketAsync(int idTicket)
    {
        using var c = _db.OpenConnection();

        // MinutosCalculados takes manual minutes first, then end minus start, then now minus start
        // for a running timer, and otherwise 0. Example: a timer started at 09:00 UTC and still
        // running at 09:30 shows 30.
        var logs = (await c.QueryAsync<TiempoLogItem>(@"
                SELECT IdLog, IdTicket, IdUsuarioAgente, InicioUtc, FinUtc, MinutosManuales,
                       Descripcion, EsFacturable, TipoActividad, FechaCreacionUtc,
                       CASE
                           WHEN MinutosManuales IS NOT NULL THEN MinutosManuales
                           WHEN FinUtc IS NOT NULL THEN DATEDIFF(MINUTE, InicioUtc, FinUtc)
                           WHEN InicioUtc IS NOT NULL THEN DATEDIFF(MINUTE, InicioUtc, GETUTCDATE())
                           ELSE 0
                       END AS MinutosCalculados
                FROM ECRMP_HelpDesk_TiempoLog
                WHERE IdTicket = @id
                ORDER BY FechaCreacionUtc DESC",
            new { id = idTicket })).ToList();

        // SUM over no rows yields NULL, which ISNULL turns into 0, and ?? covers a null result
        // row, so a ticket with no logs gets zero totals.
        var total = await c.QueryFirstOrDefaultAsync<TiempoTotalTicket>(@"
                SELECT
                    ISNULL(SUM(MinutosTotal), 0)       AS MinutosTotal,
                    ISNULL(SUM(MinutosFacturables),0)  AS MinutosFacturables,
                    ISNULL(SUM(RegistrosTotal), 0)     AS RegistrosTotal
                FROM vw_ECRMP_HelpDesk_TiempoTotal
                WHERE IdTicket = @id",
            new { id = idTicket }) ?? new TiempoTotalTicket();

        return (logs, total);
    }

    public async Task<int> IniciarAsync(int idTicket, int idAgente, string tipo, string? descripcion)
    {
        using var c = _db.OpenConnection();
        // No duplicar si ya hay uno corriendo del mismo agente
        var abiertoId = await c.ExecuteScalarAsync<int?>(@"
                SELECT TOP 1 IdLog FROM ECRMP_HelpDesk_TiempoLog
                 WHERE IdTicket = @t AND IdUsuarioAgente = @u
                   AND FinUtc IS NULL AND MinutosManuales IS NULL",
            new { t = idTicket, u = idAgente });
        // The existing open timer's id is returned, so a repeated start by the same agent does not
        // create a second running row.
        if (abiertoId.HasValue) return abiertoId.Value;

        // New timers are billable by default. The type defaults to TELEFONO and is stored
        // upper-cased.
        return await c.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_HelpDesk_TiempoLog
                    (IdTicket, IdUsuarioAgente, InicioUtc, Descripcion, EsFacturable, TipoActividad, FechaCreacionUtc)
                VALUES
                    (@t, @u, GETUTCDATE(), @d, 1, @tipo, GETUTCDATE());
                SELECT CAST(SCOPE_IDENTITY() AS INT);",
            new { t = idTicket, u = idAgente, d = descripcion, tipo = (tipo ?? "TELEFONO").ToUpperInvariant() });
    }

    public async Task<bool> DetenerAsync(int idTicket, int idAgente)
    {
        using var c = _db.OpenConnection();
        // Closes every open timer of this agent on this ticket. It returns false when none is
        // running.
        return await c.ExecuteAsync(@"
                UPDATE ECRMP_HelpDesk_TiempoLog
                   SET FinUtc = GETUTCDATE()
                 WHERE IdTicket = @t AND IdUsuarioAgente = @u
                   AND FinUtc IS NULL AND MinutosManuales IS NULL;",
            new { t = idTicket, u = idAgente }) > 0;
    }

    public async Task<int> RegistrarManualAsync(int idTicket, int idAgente, TiempoManualRequest req)
    {
        // Accepts 1 to 1440 minutes, which is at most one day, and throws before any connection is
        // opened.
        if (req.Minutos <= 0 || req.Minutos > 1440)
            throw new InvalidOperationException("Minutos debe estar entre 1 y 1440.");
        using var c = _db.OpenConnection();
        // Manual rows set both InicioUtc and MinutosManuales, so the open-timer checks in
        // IniciarAsync and DetenerAsync never treat them as running.
        return await c.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_HelpDesk_TiempoLog
                    (IdTicket, IdUsuarioAgente, InicioUtc, MinutosManuales, Descripcion, EsFacturable, TipoActividad, FechaCreacionUtc)
                VALUES
                    (@t, @u, GETUTCDATE(), @m, @d, @fact, @tipo, GETUTCDATE());
                SELECT CAST(SCOPE_IDENTITY() AS INT);",
            new { t = idTicket, u = idAgente, m = req.Minutos, d = req.Descripcion, fact = req.EsFacturable, tipo = (req.Tipo ?? "TELEFONO").ToUpperInvariant() });
    }
}
