/*
 * Manages an email outbox in SQL Server through Dapper, moving rows through the states
 * 'pendiente', 'enviando', 'enviado', 'fallido' and 'suprimido'. Queued rows are claimed in
 * batches by a sender, which then settles each one as sent, failed or suppressed, and every
 * settlement clears StuckDesdeUtc. A recovery pass returns claims whose timestamp has aged past a
 * threshold to 'pendiente'. Each method opens and disposes its own connection, so calls share no
 * state beyond the database.
 */
using EnlaceComercialPro.Services.Crm;
using Dapper;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;

/// <summary>
/// Acceso a `sis.OutboxMensajes` + suprimidos + eventos vía Dapper directo.
/// </summary>
public class OutboxService : IOutboxService
{
    /// <summary>
    /// Connection factory. Each method opens a connection with OpenConnection and disposes it when
    /// the method ends.
    /// </summary>
    private readonly ICrmDbContext _db;

    public OutboxService(ICrmDbContext db)
    {
        _db = db;
    }

    /// <summary>
    /// Only the recipient is checked here. A null ProgramarPara becomes the current UTC time in
    /// SQL, so the row is due at once, and the new Id is read back with SCOPE_IDENTITY in the same
    /// batch.
    /// </summary>
    public async Task<long> EncolarEmailAsync(EncolarEmailRequest req, string? creadoPor = null)
    {
        if (string.IsNullOrWhiteSpace(req.Destinatario)) throw new ArgumentException("Destinatario requerido");

        const string sql = """
            INSERT INTO sis.OutboxMensajes
                (Tipo, Destinatario, Asunto, CuerpoTexto, CuerpoHtml,
                 AccountId, IdProspecto, IdTicket, Estado,
                 ProgramarParaUtc, CreadoPor, PermiteBaja)
            VALUES
                ('email', @Destinatario, @Asunto, @CuerpoTexto, @CuerpoHtml,
                 @AccountId, @IdProspecto, @IdTicket, 'pendiente',
                 COALESCE(@ProgramarPara, SYSUTCDATETIME()), @CreadoPor, @PermiteBaja);
            SELECT CAST(SCOPE_IDENTITY() AS BIGINT);
            """;

        using var conn = _db.OpenConnection();
        return await conn.ExecuteScalarAsync<long>(sql, new
        {
            req.Destinatario,
            req.Asunto,
            req.CuerpoTexto,
            req.CuerpoHtml,
            req.AccountId,
            req.IdProspecto,
            req.IdTicket,
            req.ProgramarPara,
            CreadoPor = creadoPor,
            req.PermiteBaja
        });
    }

    /// <summary>
    /// Each claimed row counts one more attempt and is stamped with StuckDesdeUtc, which the
    /// recovery pass later uses to find abandoned claims. A row qualifies only when its scheduled
    /// time and its retry time have both passed. The returned objects hold post-update values, so
    /// Estado reads 'enviando'.
    /// </summary>
    public async Task<IReadOnlyList<OutboxMensaje>> TomarLotePendienteAsync(int loteSize, CancellationToken ct)
    {
        // UPDATE WHERE estado='pendiente' OUTPUT — pratica "claim & process" en una sola query.
        // READPAST evita bloqueos contra otro worker que ya tomó el row.
        const string sql = """
            UPDATE TOP (@n) O WITH (ROWLOCK, READPAST)
            SET O.Estado = 'enviando',
                O.IntentosEnvio = O.IntentosEnvio + 1,
                O.ProximoIntentoUtc = NULL,
                O.StuckDesdeUtc = SYSUTCDATETIME()
            OUTPUT INSERTED.Id, INSERTED.Tipo, INSERTED.Destinatario, INSERTED.Asunto,
                   INSERTED.CuerpoTexto, INSERTED.CuerpoHtml,
                   INSERTED.AccountId, INSERTED.IdProspecto, INSERTED.IdTicket,
                   INSERTED.Estado, INSERTED.IntentosEnvio, INSERTED.ProximoIntentoUtc,
                   INSERTED.UltimoError, INSERTED.ProgramarParaUtc, INSERTED.CreadoUtc,
                   INSERTED.EnviadoUtc, INSERTED.StuckDesdeUtc,
                   INSERTED.CreadoPor, INSERTED.PermiteBaja
            FROM sis.OutboxMensajes O
            WHERE O.Estado = 'pendiente'
              AND O.ProgramarParaUtc <= SYSUTCDATETIME()
              AND (O.ProximoIntentoUtc IS NULL OR O.ProximoIntentoUtc <= SYSUTCDATETIME())
            ORDER BY O.ProgramarParaUtc, O.Id;
            """;

        using var conn = _db.OpenConnection();
        var rows = await conn.QueryAsync<OutboxMensaje>(sql, new { n = loteSize });
        return rows.AsList();
    }

    public async Task MarcarEnviadoAsync(long idMensaje)
    {
        const string sql = """
            UPDATE sis.OutboxMensajes
            SET Estado = 'enviado', EnviadoUtc = SYSUTCDATETIME(),
                StuckDesdeUtc = NULL
            WHERE Id = @id;
            """;
        using var conn = _db.OpenConnection();
        await conn.ExecuteAsync(sql, new { id = idMensaje });
    }

    /// <summary>
    /// A non-final failure puts the row back in 'pendiente' with ProximoIntentoUtc set to proxima,
    /// and the claim query skips it until then. With definitivo the row becomes 'fallido' and
    /// proxima is ignored. IntentosEnvio is overwritten with nuevosIntentos, not incremented.
    /// </summary>
    public async Task MarcarFalloAsync(long idMensaje, int nuevosIntentos, DateTime proxima, string error, bool definitivo)
    {
        const string sql = """
            UPDATE sis.OutboxMensajes
            SET Estado = @estado,
                IntentosEnvio = @i,
                ProximoIntentoUtc = CASE WHEN @estado = 'fallido' THEN NULL ELSE @prox END,
                UltimoError = @err,
                StuckDesdeUtc = NULL
            WHERE Id = @id;
            """;
        using var conn = _db.OpenConnection();
        await conn.ExecuteAsync(sql, new
        {
            id = idMensaje,
            estado = definitivo ? "fallido" : "pendiente",
            i = nuevosIntentos,
            err = error,
            prox = proxima
        });
    }

    /// <summary>
    /// The threshold is cut to whole minutes, so 90 seconds becomes 1 and anything under a minute
    /// becomes 0, which matches every claim stamped before now. IntentosEnvio is kept, so the
    /// interrupted attempt still counts. Returns the number of rows reset.
    /// </summary>
    public async Task<int> RecuperarMensajesAtascadosAsync(TimeSpan stuckUmbral)
    {
        const string sql = """
            UPDATE sis.OutboxMensajes
            SET Estado = 'pendiente', StuckDesdeUtc = NULL
            WHERE Estado = 'enviando'
              AND StuckDesdeUtc IS NOT NULL
              AND StuckDesdeUtc < DATEADD(minute, -@min, SYSUTCDATETIME());
            """;
        using var conn = _db.OpenConnection();
        return await conn.ExecuteAsync(sql, new { min = (int)stuckUmbral.TotalMinutes });
    }

    /// <summary>
    /// The address is trimmed and lower-cased, matching the form RegistrarOptOutAsync stores. Blank
    /// input counts as not suppressed without a query.
    /// </summary>
    public async Task<bool> EstaSuprimidoAsync(string email)
    {
        if (string.IsNullOrWhiteSpace(email)) return false;
        const string sql = "SELECT COUNT(1) FROM mkt.EmailSuprimidos WHERE Email = @e AND Activo=1";
        using var conn = _db.OpenConnection();
        var c = await conn.ExecuteScalarAsync<int>(sql, new { e = email.Trim().ToLowerInvariant() });
        return c > 0;
    }

    /// <summary>
    /// The insert is skipped when an active suppression row already exists. The prospect's opt-out
    /// time and IP are written only while OptOutUtc is still null. A null origen is stored as
    /// 'unsubscribe_link'.
    /// </summary>
    public async Task RegistrarOptOutAsync(string email, int? idProspecto, string? motivo, string origen, string? ip)
    {
        if (string.IsNullOrWhiteSpace(email)) return;
        const string sql = """
            IF NOT EXISTS (SELECT 1 FROM mkt.EmailSuprimidos WHERE Email = @e AND Activo=1)
            BEGIN
                INSERT INTO mkt.EmailSuprimidos (Email, Motivo, Fuente, IdProspecto, OptOutIp)
                VALUES (@e, @mot, @org, @idp, @ip);
            END;
            IF @idp IS NOT NULL
                UPDATE mkt.Prospectos SET OptOutUtc = SYSUTCDATETIME(), OptOutIp = @ip
                WHERE Id = @idp AND OptOutUtc IS NULL;
            """;
        using var conn = _db.OpenConnection();
        await conn.ExecuteAsync(sql, new
        {
            e = email.Trim().ToLowerInvariant(),
            idp = idProspecto,
            mot = motivo,
            org = origen ?? "unsubscribe_link",
            ip
        });
    }

    /// <summary>
    /// 'suprimido' is a final state here: neither the claim query nor the recovery query selects
    /// it.
    /// </summary>
    public async Task MarcarSuprimidoAsync(long idMensaje)
    {
        const string sql = """
            UPDATE sis.OutboxMensajes
            SET Estado = 'suprimido', StuckDesdeUtc = NULL
            WHERE Id = @id;
            """;
        using var conn = _db.OpenConnection();
        await conn.ExecuteAsync(sql, new { id = idMensaje });
    }

    /// <summary>
    /// The URL, IP and user agent are cut to 500, 45 and 400 characters. Any exception, including
    /// one from opening the connection, is swallowed, so the caller gets no sign that the event was
    /// lost.
    /// </summary>
    public async Task RegistrarEventoAsync(long idMensaje, string tipo, string? url, string? ip, string? userAgent)
    {
        const string sql = """
            INSERT INTO sis.OutboxEventos (IdMensaje, Tipo, Url, Ip, UserAgent)
            VALUES (@id, @tipo, @url, @ip, @ua);
            """;
        try
        {
            using var conn = _db.OpenConnection();
            await conn.ExecuteAsync(sql, new
            {
                id = idMensaje,
                tipo,
                url = Truncar(url, 500),
                ip = Truncar(ip, 45),
                ua = Truncar(userAgent, 400)
            });
        }
        catch
        {
            // Eventos son best-effort; no romper el tracking si falla el insert.
        }
    }

    /// <summary>
    /// Null or empty input is returned unchanged; otherwise the first max characters are kept, so
    /// "abcdef" with max 3 gives "abc".
    /// </summary>
    private static string? Truncar(string? s, int max)
        => string.IsNullOrEmpty(s) ? s : (s.Length <= max ? s : s[..max]);
}
