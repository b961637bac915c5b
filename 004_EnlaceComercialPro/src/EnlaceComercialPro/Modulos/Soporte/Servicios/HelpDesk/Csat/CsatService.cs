/*
 * Issues survey tokens for help-desk tickets, stores them in Soporte.CsatInvitaciones, and turns
 * customer or agent answers into ticket state changes and history entries. Each public method
 * opens its own connection from _db. Ticket state changes go through _repo, while the history rows
 * are written on the method's own connection. An invitation leaves 'Pendiente' at most once,
 * because every update filters on that status. Customer-side methods need a token from
 * GenerarInvitacionAsync first.
 */
using System;
using System.Security.Cryptography;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Csat;

public class CsatService : ICsatService
{
    private readonly ICrmDbContext _db;
    private readonly IHelpDeskRepository _repo;

    public CsatService(ICrmDbContext db, IHelpDeskRepository repo)
    {
        _db = db;
        _repo = repo;
    }

    public async Task<string?> GenerarInvitacionAsync(int idTicket, string email)
    {
        using var c = _db.OpenConnection();
        // Reuses the newest valid pending token so repeated calls for one ticket don't stack
        // invitations; expired or answered ones fall through to a new token.
        var existente = await c.ExecuteScalarAsync<string?>(
            @"SELECT TOP 1 Token FROM Soporte.CsatInvitaciones
              WHERE IdTicket = @id AND Vigente = 1 AND Estatus = 'Pendiente' AND FechaVencimiento >= GETDATE()
              ORDER BY FechaGeneracion DESC",
            new { id = idTicket });
        if (!string.IsNullOrEmpty(existente))
            return existente;

        // Thirty random bytes encode to exactly 40 Base64 characters with no padding. Swapping '+'
        // and '/' for '-' and '_' makes the token safe in a URL.
        var bytes = RandomNumberGenerator.GetBytes(30);
        var token = Convert.ToBase64String(bytes).Replace('+', '-').Replace('/', '_').TrimEnd('=');

        // Stores the token itself; the invitation expires seven days after generation.
        await c.ExecuteAsync(
            @"INSERT INTO Soporte.CsatInvitaciones (
                IdTicket, Token, Estatus, Vigente, EmailDestino, FechaGeneracion, FechaVencimiento
            ) VALUES (
                @id, @hash, 'Pendiente', 1, @email, GETDATE(), DATEADD(DAY, 7, GETDATE())
            )",
            new { id = idTicket, hash = token, email });

        return token;
    }

    public async Task<CsatInvitacion?> ObtenerPorTokenAsync(string token)
    {
        using var c = _db.OpenConnection();
        // Has no filter on Vigente, status or expiry, so answered or expired invitations are still
        // returned. The LEFT JOIN keeps the row when the ticket is missing, leaving TicketFolio
        // null.
        return await c.QueryFirstOrDefaultAsync<CsatInvitacion>(
            @"SELECT i.*, t.Folio AS TicketFolio
              FROM Soporte.CsatInvitaciones i
              LEFT JOIN Incidencias.Tickets t ON t.Id = i.IdTicket
              WHERE i.Token = @h
              ORDER BY i.FechaGeneracion DESC",
            new { h = token });
    }

    public async Task<bool> ResponderAsync(string token, byte calificacion, string? comentario)
    {
        // Rejects 0 and 6–255 before any query. Unknown, expired, inactive or already answered
        // tokens also yield false, because the UPDATE affects no rows.
        if (calificacion < 1 || calificacion > 5) return false;

        using var c = _db.OpenConnection();
        return await c.ExecuteAsync(
            @"UPDATE Soporte.CsatInvitaciones
              SET Estatus = 'Respondido', Calificacion = @cal, Comentario = @com, FechaRespuesta = GETDATE()
              WHERE Token = @h AND Vigente = 1 AND FechaVencimiento >= GETDATE() AND Estatus = 'Pendiente'",
            new { h = token, cal = calificacion, com = comentario }) > 0;
    }

    public async Task<bool> ConfirmarSolucionAsync(string token, bool aceptado, byte? calificacion, string? texto)
    {
        using var c = _db.OpenConnection();
        // NULLIF maps 'Pendiente' to null, so a non-null Estatus means the invitation was already
        // answered.
        var inv = await c.QueryFirstOrDefaultAsync<(int IdTicket, DateTime? Fecha, string? Estatus, string? Estado)>(
            @"SELECT i.IdTicket, i.FechaVencimiento, NULLIF(i.Estatus, 'Pendiente') AS Estatus, e.Estatus AS Estado
              FROM Soporte.CsatInvitaciones i
              LEFT JOIN Incidencias.Tickets t ON t.Id = i.IdTicket
              LEFT JOIN Catalogos.Estados e ON e.Id = t.IdEstado
              WHERE i.Token = @h",
            new { h = token });
        // When no row matches, the tuple is default and IdTicket is 0.
        if (inv.IdTicket == 0) return false;
        if (!string.IsNullOrEmpty(inv.Estatus)) return false;
        // Only tickets currently 'Resuelto' or 'En Proceso' can be confirmed or rejected, compared
        // without regard to case.
        if (!string.Equals(inv.Estado, "Resuelto", StringComparison.OrdinalIgnoreCase) &&
            !string.Equals(inv.Estado, "En Proceso", StringComparison.OrdinalIgnoreCase))
            return false;

        // Keeps the first 1000 characters of longer text.
        if (texto is not null && texto.Length > 1000)
            texto = texto[..1000];

        if (aceptado)
        {
            // A missing or out-of-range rating is stored as 0. For example, 7 becomes 0 and 4
            // stays 4.
            byte cal = calificacion.HasValue && calificacion.Value is >= 1 and <= 5
                ? calificacion.Value : (byte)0;
            // Re-checking 'Pendiente' here means a concurrent answer leaves n at 0. That stops the
            // ticket from being closed twice.
            var n = await c.ExecuteAsync(
                @"UPDATE Soporte.CsatInvitaciones
                  SET Estatus = 'Respondido', Calificacion = @cal, Comentario = @com, FechaRespuesta = GETDATE()
                  WHERE Token = @h AND Vigente = 1 AND Estatus = 'Pendiente'",
                new { h = token, cal, com = texto });
            if (n == 0) return false;

            await _repo.CambiarEstadoAsync(inv.IdTicket, "Cerrado", "Sistema");
            await RegistrarHistorialCierreAsync(c, inv.IdTicket, "Cliente confirmó la solución. CSAT calificado.");
        }
        else
        {
            var n = await c.ExecuteAsync(
                @"UPDATE Soporte.CsatInvitaciones
                  SET Estatus = 'Respondido', Comentario = @mot, FechaRespuesta = GETDATE()
                  WHERE Token = @h AND Vigente = 1 AND Estatus = 'Pendiente'",
                new { h = token, mot = texto });
            if (n == 0) return false;

            // A rejection sends the ticket back to 'En Proceso' and records the customer's reason,
            // or a fixed note when blank.
            await _repo.CambiarEstadoAsync(inv.IdTicket, "En Proceso", "Sistema");
            var motivo = string.IsNullOrWhiteSpace(texto) ? "Motivo no proporcionado." : texto;
            await RegistrarHistorialCierreAsync(c, inv.IdTicket, $"Cliente reportó que el problema NO está resuelto. Motivo: {motivo}");
        }
        return true;
    }

    /// <summary>
    /// Adds a public history entry (Publico = 1) on the caller's already open connection.
    /// </summary>
    private static async Task RegistrarHistorialCierreAsync(System.Data.IDbConnection c, int idTicket, string cuerpo)
    {
        await c.ExecuteAsync(@"
            INSERT INTO Incidencias.HistorialTickets (
                IdTicket, IdTipoMensaje, Cuerpo, Publico, FechaCreacion
            )
            VALUES (@id, 7, @cuerpo, 1, GETDATE())",
            new { id = idTicket, cuerpo });
    }

    public async Task<CsatInvitacion?> ObtenerPorTicketAsync(int idTicket)
    {
        using var c = _db.OpenConnection();
        // Returns the latest invitation for the ticket, whatever its status or expiry.
        return await c.QueryFirstOrDefaultAsync<CsatInvitacion>(
            "SELECT * FROM Soporte.CsatInvitaciones WHERE IdTicket = @id ORDER BY FechaGeneracion DESC",
            new { id = idTicket });
    }

    public async Task<bool> ConfirmarPorAgenteAsync(int idTicket, string usuario)
    {
        using var c = _db.OpenConnection();
        var estado = await c.ExecuteScalarAsync<string?>(
            "SELECT e.Estatus FROM Incidencias.Tickets t LEFT JOIN Catalogos.Estados e ON e.Id = t.IdEstado WHERE t.Id = @id",
            new { id = idTicket });
        if (!string.Equals(estado, "Resuelto", StringComparison.OrdinalIgnoreCase) &&
            !string.Equals(estado, "En Proceso", StringComparison.OrdinalIgnoreCase))
            return false;

        // Marks pending invitations answered without a rating. If none exist, zero rows change and
        // the ticket is still closed.
        await c.ExecuteAsync(
            @"UPDATE Soporte.CsatInvitaciones
              SET Estatus = 'Respondido', FechaRespuesta = GETDATE()
              WHERE IdTicket = @id AND Vigente = 1 AND Estatus = 'Pendiente'",
            new { id = idTicket });

        await _repo.CambiarEstadoAsync(idTicket, "Cerrado", usuario);

        // The agent name goes into both AutorUsuario and the message body.
        await c.ExecuteAsync(@"
            INSERT INTO Incidencias.HistorialTickets (
                IdTicket, IdTipoMensaje, Cuerpo, Publico, AutorUsuario, FechaCreacion
            )
            VALUES (@id, 7, @cuerpo, 1, @u, GETDATE())",
            new { id = idTicket, u = usuario, cuerpo = $"Agente '{usuario}' confirmó el cierre tras validación telefónica del cliente." });
        return true;
    }
}
