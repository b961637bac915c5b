/*
 * Stores typed links between two tickets, and a pair is kept once whichever side created it.
 * Listing flips each row so that the requested ticket is always IdTicket and the other one is the
 * related ticket, then joins that ticket's title and status. Creation validates the target and the
 * type, returns the id of an existing link for the same pair, and otherwise inserts a new row.
 */
using Dapper;
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Vinculos;

public class VinculosService : IVinculosService
{
    /// <summary>
    /// The set is case-insensitive, and CrearAsync turns any type outside it into RELATED instead
    /// of failing.
    /// </summary>
    private static readonly HashSet<string> TiposValidos = new(StringComparer.OrdinalIgnoreCase)
        { "RELATED", "DUPLICATE", "BLOCKS", "PARENT" };

    private readonly ICrmDbContext _db;

    public VinculosService(ICrmDbContext db) => _db = db;

    public async Task<IReadOnlyList<VinculoItem>> ListarPorTicketAsync(int idTicket)
    {
        using var c = _db.OpenConnection();
        // El vinculo se almacena como (A,B) -- normalizamos para que el id "target" siempre sea el otro.
        return (await c.QueryAsync<VinculoItem>(@"
                SELECT v.IdVinculo,
                       @id AS IdTicket,
                       CASE WHEN v.IdTicketA = @id THEN v.IdTicketB ELSE v.IdTicketA END AS IdTicketRelacionado,
                       v.Tipo,
                       v.FechaCreacion,
                       t2.Titulo AS TituloRelacionado,
                       t2.Estado AS EstadoRelacionado
                FROM ECRMP_HelpDesk_TicketsVinculos v
                LEFT JOIN ECRMP_HelpDesk_Tickets t2
                    ON t2.IdTicket = CASE WHEN v.IdTicketA = @id THEN v.IdTicketB ELSE v.IdTicketA END
                WHERE v.IdTicketA = @id OR v.IdTicketB = @id
                ORDER BY v.FechaCreacion DESC",
            new { id = idTicket })).ToList();
    }

    public async Task<int> CrearAsync(int idTicket, int idOtroTicket, string tipo, string usuario)
    {
        // A self-link or a non-positive target is rejected before any database access.
        if (idTicket == idOtroTicket || idOtroTicket <= 0)
            throw new InvalidOperationException("Ticket destino inválido.");
        var t = (tipo ?? "RELATED").Trim().ToUpperInvariant();
        if (!TiposValidos.Contains(t)) t = "RELATED";

        using var c = _db.OpenConnection();
        // Evitar duplicados del mismo par en cualquier orden
        var existente = await c.ExecuteScalarAsync<int?>(@"
                SELECT TOP 1 IdVinculo FROM ECRMP_HelpDesk_TicketsVinculos
                 WHERE (IdTicketA = @a AND IdTicketB = @b)
                    OR (IdTicketA = @b AND IdTicketB = @a)",
            new { a = idTicket, b = idOtroTicket });
        // An existing link is returned unchanged, even when its stored type differs from the one
        // requested.
        if (existente.HasValue) return existente.Value;

        return await c.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_HelpDesk_TicketsVinculos (IdTicketA, IdTicketB, Tipo, CreadoPor)
                VALUES (@a, @b, @t, @u);
                SELECT CAST(SCOPE_IDENTITY() AS INT);",
            new { a = idTicket, b = idOtroTicket, t, u = usuario });
    }

    public async Task<bool> EliminarAsync(int idVinculo)
    {
        using var c = _db.OpenConnection();
        // Returns false when no link has that id.
        return await c.ExecuteAsync(
            "DELETE FROM ECRMP_HelpDesk_TicketsVinculos WHERE IdVinculo = @id",
            new { id = idVinculo }) > 0;
    }
}
