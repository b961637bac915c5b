/*
 * Manages survey invitations, each keyed by a random URL-safe token that lets the recipient answer
 * without logging in. Generating an invitation reuses the ticket's newest token when one exists,
 * so repeated calls return the same link. Otherwise it inserts a new row. Lookup by token also
 * returns the ticket title and prospect name, lookup by ticket returns the newest row, and
 * answering writes a 1–5 rating only once per token. Each method opens and disposes its own
 * connection.
 */
using System.Data;
using System.Security.Cryptography;
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Csat;

public class CsatService : ICsatService
{
    private readonly ICrmDbContext _db;
    public CsatService(ICrmDbContext db) { _db = db; }

    /// <summary>Crea una invitación con hash único para responder la encuesta sin login.</summary>
    public async Task<string> GenerarInvitacionAsync(int idTicket, string email)
    {
        using var cnn = _db.OpenConnection();
        var existing = await cnn.ExecuteScalarAsync<string?>(
            "SELECT TOP 1 HashUnico FROM ECRMP_HelpDesk_CSATInvitaciones WHERE IdTicket = @id ORDER BY IdInvitacion DESC",
            new { id = idTicket });
        // When a token is reused, the email argument is ignored, so a changed address is not
        // recorded for that ticket.
        if (!string.IsNullOrEmpty(existing)) return existing!;

        // Hash criptográfico (32 bytes aleatorios en base64-url).
        var bytes = RandomNumberGenerator.GetBytes(32);
        // 32 bytes encode to 44 base64 characters with one '=' pad. Swapping '+' and '/' and
        // trimming the pad yields a 43-character token that fits in a URL path.
        var token = Convert.ToBase64String(bytes).Replace('+', '-').Replace('/', '_').TrimEnd('=');

        // IdEncuesta is always written as 0, and FechaEnvio comes from the database server clock
        // rather than the app's.
        await cnn.ExecuteAsync(@"
                INSERT INTO ECRMP_HelpDesk_CSATInvitaciones
                    (IdTicket, IdEncuesta, HashUnico, EmailEnviado, FechaEnvio)
                VALUES
                    (@id, 0, @hash, @email, GETDATE())",
            new { id = idTicket, hash = token, email });
        return token;
    }

    /// <summary>Obtiene la encuesta por su token (sin requerir login). Devuelve null si no existe.</summary>
    public async Task<CsatInvitacion?> ObtenerPorTokenAsync(string token)
    {
        using var cnn = _db.OpenConnection();
        // The inner join means an invitation whose ticket row is gone is not found, while the left
        // join leaves ProspectoNombre null when the ticket has no prospect.
        return await cnn.QueryFirstOrDefaultAsync<CsatInvitacion>(@"
                SELECT i.IdInvitacion, i.IdTicket, i.HashUnico, i.EmailEnviado, i.FechaEnvio,
                       i.FechaRespuesta, i.Calificacion, i.Comentario,
                       t.Titulo AS TicketTitulo,
                       pr.Nombre AS ProspectoNombre
                FROM ECRMP_HelpDesk_CSATInvitaciones i
                INNER JOIN ECRMP_HelpDesk_Tickets t ON t.IdTicket = i.IdTicket
                LEFT JOIN ECRMP_Prospectos pr ON pr.IdProspecto = t.IdProspecto
                WHERE i.HashUnico = @h", new { h = token });
    }

    public async Task<bool> ResponderAsync(string token, byte calificacion, string? comentario)
    {
        // Because the parameter is a byte, negatives cannot arrive, so only 0 and 6–255 are
        // rejected here, before any database work.
        if (calificacion < 1 || calificacion > 5) return false;
        using var cnn = _db.OpenConnection();
        // Solo acepta responder si FechaRespuesta es NULL (idempotente).
        var filas = await cnn.ExecuteAsync(@"
                UPDATE ECRMP_HelpDesk_CSATInvitaciones
                   SET Calificacion = @cal,
                       Comentario   = @com,
                       FechaRespuesta = GETDATE()
                 WHERE HashUnico = @h
                   AND FechaRespuesta IS NULL;",
            new { h = token, cal = calificacion, com = comentario });
        // False covers an unknown token, an already answered invitation and an out-of-range rating
        // alike, so callers cannot tell these apart.
        return filas > 0;
    }

    /// <summary>Última invitación de un ticket (para mostrar CTA/estado).</summary>
    public async Task<CsatInvitacion?> ObtenerPorTicketAsync(int idTicket)
    {
        using var cnn = _db.OpenConnection();
        // The highest IdInvitacion is treated as newest. This returns null when the ticket has no
        // invitation, and TicketTitulo and ProspectoNombre stay unset because they are not
        // selected.
        return await cnn.QueryFirstOrDefaultAsync<CsatInvitacion>(@"
                SELECT TOP 1 IdInvitacion, IdTicket, HashUnico, EmailEnviado, FechaEnvio,
                       FechaRespuesta, Calificacion, Comentario
                FROM ECRMP_HelpDesk_CSATInvitaciones
                WHERE IdTicket = @id
                ORDER BY IdInvitacion DESC", new { id = idTicket });
    }
}
