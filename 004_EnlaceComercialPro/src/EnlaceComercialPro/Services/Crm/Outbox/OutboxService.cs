/*
 * Persists outbound emails in ECRMP_OutboxMensajes and moves them through PENDIENTE, ENVIANDO,
 * ENVIADO and FALLIDO for the dispatcher. Enqueuing inserts a PENDIENTE row; taking a batch
 * atomically flips due rows to ENVIANDO and stamps FechaProgramada with the claim time; marking
 * success or failure then closes or reschedules the row. FechaProgramada thus holds the due time
 * while pending and the claim time while sending, which is what stuck-message recovery measures
 * against. Each call opens its own connection.
 */
using Dapper;

namespace EnlaceComercialPro.Services.Crm.Outbox;

/// <summary>
/// Cola transaccional para envíos. Reusa SmtpEmailService para entrega física.
/// - Al guardar un ticket: EncolarEmailAsync(...).
/// - OutboxDispatcherService drena cada N segundos.
/// - Reintentos + backoff exponencial + estado FALLIDO definitivo.
/// </summary>
public class OutboxService : IOutboxService
{
    private readonly ICrmDbContext _db;
    public OutboxService(ICrmDbContext db) => _db = db;

    public async Task<long> EncolarEmailAsync(EncolarEmailRequest req, string? creadoPor = null)
    {
        // Checked before any connection is opened; the recipient being present is the only
        // validation here.
        if (string.IsNullOrWhiteSpace(req.Destinatario)) throw new ArgumentException("Destinatario requerido.");
        using var cn = _db.OpenConnection();
        // The channel is always written as 'EMAIL', a null ProgramarPara makes the row due at the
        // database server's current time, and the new IdMensaje is returned via OUTPUT.
        return await cn.ExecuteScalarAsync<long>(@"
                INSERT INTO ECRMP_OutboxMensajes
                    (Canal, Destinatario, Asunto, CuerpoTexto, CuerpoHtml, AccountId,
                     IdProspecto, IdTicket, Estado, FechaProgramada, CreadoPor)
                OUTPUT INSERTED.IdMensaje
                VALUES ('EMAIL', @Destinatario, @Asunto, @CuerpoTexto, @CuerpoHtml, @AccountId,
                        @IdProspecto, @IdTicket, 'PENDIENTE', ISNULL(@ProgramarPara, GETDATE()), @CreadoPor)",
            new
            {
                req.Destinatario,
                req.Asunto,
                req.CuerpoTexto,
                req.CuerpoHtml,
                req.AccountId,
                req.IdProspecto,
                req.IdTicket,
                req.ProgramarPara,
                CreadoPor = creadoPor
            });
    }

    /// <summary>
    /// Toma un lote de mensajes PENDIENTES cuyo FechaProgramada ya pasó y los marca ENVIANDO.
    /// Usa bloqueo UPDLOCK + READPAST para que dos workers no compitan por el mismo mensaje.
    /// </summary>
    public async Task<IReadOnlyList<OutboxMensaje>> TomarLotePendienteAsync(int loteSize, CancellationToken ct)
    {
        using var cn = _db.OpenConnection();
        // The update writes the claim time into FechaProgramada, but OUTPUT takes
        // DELETED.FechaProgramada, so returned objects carry the original due time while the row
        // records when it was claimed. Rows are served oldest due first, with IdMensaje breaking
        // ties.
        var sql = @"
                ;WITH Cte AS (
                    SELECT TOP (@n) *
                    FROM ECRMP_OutboxMensajes WITH (READPAST, UPDLOCK, ROWLOCK)
                    WHERE Estado = 'PENDIENTE' AND FechaProgramada <= GETDATE()
                    ORDER BY FechaProgramada ASC, IdMensaje ASC
                )
                UPDATE Cte
                   SET Estado = 'ENVIANDO', FechaProgramada = GETDATE()
                OUTPUT INSERTED.IdMensaje, INSERTED.Canal, INSERTED.Destinatario, INSERTED.Asunto,
                       INSERTED.CuerpoTexto, INSERTED.CuerpoHtml, INSERTED.AccountId,
                       INSERTED.IdProspecto, INSERTED.IdTicket, INSERTED.Estado, INSERTED.Intentos,
                       INSERTED.UltimoError, INSERTED.FechaCreacion, DELETED.FechaProgramada,
                       INSERTED.FechaEnvio, INSERTED.CreadoPor;";
        // Dapper maps the output columns onto OutboxMensaje by name; an empty list means nothing
        // was due or every due row was locked by another worker.
        var rows = await cn.QueryAsync<OutboxMensaje>(sql, new { n = loteSize });
        return rows.AsList();
    }

    public async Task MarcarEnviadoAsync(long idMensaje)
    {
        using var cn = _db.OpenConnection();
        // Clears UltimoError so a message that succeeded after retries no longer shows its last
        // failure.
        const string sql = @"
                UPDATE ECRMP_OutboxMensajes
                   SET Estado = 'ENVIADO', FechaEnvio = GETDATE(), UltimoError = NULL
                 WHERE IdMensaje = @id";
        await cn.ExecuteAsync(sql, new { id = idMensaje });
    }

    public async Task MarcarFalloAsync(long idMensaje, int nuevosIntentos, DateTime proxima, string error, bool definitivo)
    {
        using var cn = _db.OpenConnection();
        const string sql = @"
                UPDATE ECRMP_OutboxMensajes
                   SET Estado = @estado, Intentos = @i, UltimoError = @err, FechaProgramada = @prox
                 WHERE IdMensaje = @id";
        // Non-definitive failures go back to PENDIENTE with FechaProgramada set to proxima, so
        // TomarLotePendienteAsync skips them until then; FALLIDO rows match neither the batch
        // query nor recovery.
        await cn.ExecuteAsync(sql, new
        {
            id = idMensaje,
            estado = definitivo ? "FALLIDO" : "PENDIENTE",
            i = nuevosIntentos,
            err = error,
            prox = proxima
        });
    }

    /// <summary>
    /// Recupera mensajes que quedaron atascados en ENVIANDO (proceso anterior crasheó a mitad).
    /// El ciclo de dispatch invoca esto antes de tomar el lote.
    /// </summary>
    public async Task<int> RecuperarMensajesAtascadosAsync(TimeSpan stuckUmbral)
    {
        using var cn = _db.OpenConnection();
        const string sql = @"
                UPDATE ECRMP_OutboxMensajes
                   SET Estado = 'PENDIENTE'
                 WHERE Estado = 'ENVIANDO'
                   AND DATEDIFF(MINUTE, FechaProgramada, GETDATE()) > @min";
        // The threshold is truncated to whole minutes and DATEDIFF counts minute boundaries, so
        // with 10 minutes a row claimed at 10:00:30 is reset once checked at 10:11:00 or later (11
        // > 10). Returns how many rows were reset.
        return await cn.ExecuteAsync(sql, new { min = (int)stuckUmbral.TotalMinutes });
    }
}
