/*
 * Stores and reads typed links between help-desk tickets through Dapper, opening a connection per
 * call from the injected context. Creation normalizes the type and reuses any link already joining
 * the same two tickets in either direction. Listing joins the linked ticket to return its number,
 * and deletion and lookup work by link id.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Vinculos;

public class VinculosService : IVinculosService
{
    private readonly ICrmDbContext _db;

    /// <summary>
    /// Allowed link types, matched case-insensitively; any other value falls back to RELATED.
    /// </summary>
    private static readonly HashSet<string> Tipos = new(StringComparer.OrdinalIgnoreCase)
    {
        "RELATED", "CAUSADO_POR", "DUPLICADO", "BLOQUEA"
    };

    public VinculosService(ICrmDbContext db)
    {
        _db = db;
    }

    public async Task<IReadOnlyList<VinculoItem>> ListarPorTicketAsync(int idTicket)
    {
        using var cn = _db.OpenConnection();
        // Links in either direction are returned, matching CrearAsync, which treats pairs as
        // undirected; the joined number is always that of the other ticket.
        var rows = await cn.QueryAsync<VinculoItem>(@"
SELECT v.HelpDeskVinculoId, v.HelpDeskTicketId, v.HelpDeskTicketIdVinculado, v.TipoVinculo,
       v.CreadoPor, v.CreadoEnUtc, t.Numero AS NumeroTicketVinculado
FROM svc.HelpDeskTicketVinculo v
INNER JOIN svc.HelpDeskTickets t ON t.HelpDeskTicketId =
    CASE WHEN v.HelpDeskTicketId = @id THEN v.HelpDeskTicketIdVinculado ELSE v.HelpDeskTicketId END
WHERE v.HelpDeskTicketId = @id OR v.HelpDeskTicketIdVinculado = @id
ORDER BY v.TipoVinculo, t.Numero",
            new { id = idTicket });
        return rows.ToList();
    }

    public async Task<int> CrearAsync(int idTicket, int idOtroTicket, string tipo, string usuario)
    {
        // Self-links and non-positive ids are rejected before any database call.
        if (idTicket == idOtroTicket || idOtroTicket <= 0)
            throw new InvalidOperationException("El ticket vinculado no es válido.");

        // A null type becomes RELATED, and " bloquea " becomes BLOQUEA.
        var t = (tipo ?? "RELATED").Trim().ToUpperInvariant();
        if (!Tipos.Contains(t)) t = "RELATED";

        using var cn = _db.OpenConnection();

        var exist = await cn.ExecuteScalarAsync<int?>(@"
SELECT HelpDeskVinculoId FROM svc.HelpDeskTicketVinculo
WHERE (HelpDeskTicketId = @a AND HelpDeskTicketIdVinculado = @b)
   OR (HelpDeskTicketId = @b AND HelpDeskTicketIdVinculado = @a)",
            new { a = idTicket, b = idOtroTicket });
        // An existing pair in either direction returns its id and keeps its stored type, so the
        // requested type is dropped.
        if (exist.HasValue) return exist.Value;

        // The insert and SCOPE_IDENTITY run in one batch, so the new link's id comes back in the
        // same call.
        return await cn.ExecuteScalarAsync<int>(@"
INSERT INTO svc.HelpDeskTicketVinculo (HelpDeskTicketId, HelpDeskTicketIdVinculado, TipoVinculo, CreadoPor, CreadoEnUtc)
VALUES (@a, @b, @t, @u, (SYSUTCDATETIME()));
SELECT SCOPE_IDENTITY();",
            new { a = idTicket, b = idOtroTicket, t, u = usuario });
    }

    public async Task<bool> EliminarAsync(int idVinculo)
    {
        using var cn = _db.OpenConnection();
        var n = await cn.ExecuteAsync(
            "DELETE FROM svc.HelpDeskTicketVinculo WHERE HelpDeskVinculoId = @id",
            new { id = idVinculo });
        // False when no row had that id.
        return n > 0;
    }

    public async Task<(int, int)?> TicketsDeAsync(int idVinculo)
    {
        using var cn = _db.OpenConnection();
        var row = await cn.QueryFirstOrDefaultAsync<dynamic>(
            "SELECT HelpDeskTicketId, HelpDeskTicketIdVinculado FROM svc.HelpDeskTicketVinculo WHERE HelpDeskVinculoId = @id",
            new { id = idVinculo });
        // Null when the link id is not found.
        if (row == null) return null;
        return ((int)row.HelpDeskTicketId, (int)row.HelpDeskTicketIdVinculado);
    }
}
