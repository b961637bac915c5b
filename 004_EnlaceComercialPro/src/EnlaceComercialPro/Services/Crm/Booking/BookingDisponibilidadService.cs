/*
 * Computes a booking page's free time slots for one day, creates reservations inside a
 * serializable transaction that rechecks overlaps, and finds or cancels reservations by a random
 * token. It also lists, creates and deletes blocked time ranges. Every method opens its own
 * connection from the injected context and disposes it on return. Reservations marked 'CANCELADA'
 * are ignored by both the slot calculation and the conflict check. Blocks come in two kinds: those
 * tied to one page, and those with no page that apply to all pages of the owning user.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Booking;

public class BookingDisponibilidadService : IBookingDisponibilidadService
{
    private readonly ICrmDbContext _db;
    public BookingDisponibilidadService(ICrmDbContext db) => _db = db;

    public async Task<DisponibilidadDiaDto> ObtenerDisponibilidadAsync(int idPagina, DateTime fecha)
    {
        using var c = _db.OpenConnection();
        var pag = await c.QueryFirstOrDefaultAsync<BookingPagina>(@"
            SELECT IdPagina, Usuario, Slug, Titulo, DuracionMinutos, BufferMinutos,
                   HorarioInicio, HorarioFin, DiasSemana, Activa
            FROM ECRMP_BookingPaginas WHERE IdPagina = @id", new { id = idPagina });

        // A missing or inactive page yields a disabled day with no slots, not an error.
        if (pag == null || !pag.Activa)
            return new DisponibilidadDiaDto { Fecha = fecha.Date, DiaHabilitado = false };

        // Verificar que el día de la semana esté habilitado (0=Domingo ... 6=Sábado)
        var diaSemana = (int)fecha.DayOfWeek;
        // DiasSemana is a comma-separated list of DayOfWeek numbers, and entries that don't parse
        // are skipped; with "1,2,3,4,5", a Saturday (6) is reported as disabled.
        var dias = pag.DiasSemana.Split(',', StringSplitOptions.RemoveEmptyEntries);
        if (!dias.Any(d => int.TryParse(d.Trim(), out var n) && n == diaSemana))
            return new DisponibilidadDiaDto { Fecha = fecha.Date, DiaHabilitado = false };

        // Unparseable or missing hours fall back to a 09:00–18:00 day.
        var horIni = ParseTime(pag.HorarioInicio, "09:00");
        var horFin = ParseTime(pag.HorarioFin, "18:00");
        // A duration of zero or less becomes 30 minutes, and a negative buffer is treated as zero.
        var dur = pag.DuracionMinutos > 0 ? pag.DuracionMinutos : 30;
        var buffer = Math.Max(0, pag.BufferMinutos);

        var inicioDia = fecha.Date.Add(horIni);
        var finDia = fecha.Date.Add(horFin);

        // Reservas existentes + bloqueos
        var reservas = (await c.QueryAsync<(DateTime ini, DateTime fin)>(@"
            SELECT FechaInicio, FechaFin FROM ECRMP_BookingReservas
            WHERE IdPagina = @id
              AND Estado <> 'CANCELADA'
              AND FechaInicio < @fin
              AND FechaFin > @ini",
            new { id = idPagina, ini = inicioDia.AddMinutes(-buffer), fin = finDia.AddMinutes(buffer) }
        )).ToList();

        // Blocks are not padded by the buffer, unlike reservations, whose query window is widened
        // by the buffer on both ends. A block matches if it belongs to this page or if it has no
        // page and belongs to the page's user.
        var bloqueos = (await c.QueryAsync<(DateTime ini, DateTime fin)>(@"
            SELECT FechaInicio, FechaFin FROM ECRMP_BookingBloqueos
            WHERE FechaInicio < @fin AND FechaFin > @ini
              AND (IdPagina = @id OR (IdPagina IS NULL AND Usuario = @u))",
            new { id = idPagina, u = pag.Usuario, ini = inicioDia, fin = finDia }
        )).ToList();

        var slots = new List<SlotDisponibleDto>();
        // Slot starts advance by duration plus buffer, and a slot is kept only if it ends by
        // closing time; with 09:00–18:00, 30 minutes and a buffer of 10, starts run 09:00, 09:40,
        // 10:20 … 17:00, and 17:40 is dropped because it would end at 18:10.
        for (var t = inicioDia; t.AddMinutes(dur) <= finDia; t = t.AddMinutes(dur + buffer))
        {
            var slotFin = t.AddMinutes(dur);
            // Each reservation is padded by the buffer on both sides; with a 10:30–11:00
            // reservation and a buffer of 10, an 11:00 slot is rejected because it starts before
            // 11:10.
            if (reservas.Any(r => t < r.fin.AddMinutes(buffer) && slotFin.AddMinutes(buffer) > r.ini)) continue;
            // A block rejects any slot that overlaps it, even by one minute.
            if (bloqueos.Any(b => t < b.fin && slotFin > b.ini)) continue;
            slots.Add(new SlotDisponibleDto
            {
                Inicio = t,
                Fin = slotFin,
                Etiqueta = t.ToString("HH:mm") + " – " + slotFin.ToString("HH:mm")
            });
        }

        // Fecha always carries only the date part of the requested value.
        return new DisponibilidadDiaDto { Fecha = fecha.Date, DiaHabilitado = true, Slots = slots };
    }

    /// <summary>
    /// Books one slot: it derives the end time from the page's duration, rejects overlaps with live
    /// reservations and blocks, inserts the reservation as confirmed and returns its new id with a
    /// cancellation token. Validation failures throw ArgumentException or
    /// InvalidOperationException, and the caller is expected to handle them.
    /// </summary>
    public async Task<(int idReserva, string token)> CrearReservaSeguraAsync(BookingReserva req)
    {
        using var c = _db.OpenConnection();
        // Anti doble-booking: transacción serializable con UPDLOCK/HOLDLOCK; ante cualquier error
        // se hace rollback y se relanza para que el controller decida.
        if (c.State != System.Data.ConnectionState.Open) c.Open();
        // Serializable isolation keeps the range read by the overlap check locked until commit, so
        // two concurrent requests for the same time cannot both pass the check.
        using var tx = c.BeginTransaction(System.Data.IsolationLevel.Serializable);
        try
        {
            // A missing page makes the scalar come back as 0, so it is rejected together with
            // pages whose duration is not positive.
            var dur = await c.ExecuteScalarAsync<int>(
                "SELECT DuracionMinutos FROM ECRMP_BookingPaginas WHERE IdPagina = @id",
                new { id = req.IdPagina }, tx);
            if (dur <= 0) throw new ArgumentException("Página de booking no encontrada o sin duración.");
            // FechaFin is overwritten on the caller's object, so any end time the caller supplied
            // is ignored.
            req.FechaFin = req.FechaInicio.AddMinutes(dur);

            // UPDLOCK with HOLDLOCK holds update and range locks on the matched rows until the
            // transaction ends. The overlap test here uses the plain interval, without buffer
            // padding.
            var conflicto = await c.ExecuteScalarAsync<int>(@"
                SELECT COUNT(*) FROM ECRMP_BookingReservas WITH (UPDLOCK, HOLDLOCK)
                WHERE IdPagina = @id
                  AND Estado <> 'CANCELADA'
                  AND FechaInicio < @fin
                  AND FechaFin > @ini",
                new { id = req.IdPagina, ini = req.FechaInicio, fin = req.FechaFin }, tx);
            if (conflicto > 0) throw new InvalidOperationException("Horario no disponible — alguien lo tomó.");

            // The subquery resolves the page's owner, so blocks for the whole user also count.
            var bloq = await c.ExecuteScalarAsync<int>(@"
                SELECT COUNT(*) FROM ECRMP_BookingBloqueos
                WHERE FechaInicio < @fin AND FechaFin > @ini
                  AND (IdPagina = @id OR (IdPagina IS NULL AND Usuario =
                       (SELECT Usuario FROM ECRMP_BookingPaginas WHERE IdPagina = @id)))",
                new { id = req.IdPagina, ini = req.FechaInicio, fin = req.FechaFin }, tx);
            if (bloq > 0) throw new InvalidOperationException("Ese horario está bloqueado por el vendedor.");

            // 24 random bytes give 32 Base64 characters, so there is no padding to trim.
            var token = GenerarTokenUrlSafe(24);
            // OUTPUT INSERTED returns the identity of the new row, and the creation time comes
            // from the database clock.
            var id = await c.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_BookingReservas
                    (IdPagina, FechaInicio, FechaFin, ClienteNombre, ClienteEmail, ClienteTelefono,
                     Notas, Estado, FechaCreacion, TokenCancelacion)
                OUTPUT INSERTED.IdReserva
                VALUES (@IdPagina, @FechaInicio, @FechaFin, @ClienteNombre, @ClienteEmail, @ClienteTelefono,
                        @Notas, 'CONFIRMADA', GETDATE(), @Token)",
                new
                {
                    req.IdPagina,
                    req.FechaInicio,
                    req.FechaFin,
                    req.ClienteNombre,
                    req.ClienteEmail,
                    req.ClienteTelefono,
                    req.Notas,
                    Token = token
                }, tx);

            tx.Commit();
            return (id, token);
        }
        catch
        {
            // Every exception rolls back, including the validation throws above, and the bare
            // throw keeps the original stack.
            tx.Rollback();
            throw;
        }
    }

    /// <summary>
    /// Returns false when the token is unknown or the reservation is already cancelled, so a
    /// repeated cancel reports false.
    /// </summary>
    public async Task<bool> CancelarPorTokenAsync(string token, string motivo)
    {
        using var c = _db.OpenConnection();
        var n = await c.ExecuteAsync(@"
            UPDATE ECRMP_BookingReservas
               SET Estado = 'CANCELADA', MotivoCancelacion = @m
             WHERE TokenCancelacion = @t AND Estado <> 'CANCELADA'",
            new { t = token, m = motivo });
        return n > 0;
    }

    /// <summary>
    /// The LEFT JOIN still returns the reservation if its page row is gone, with PaginaTitulo null;
    /// the token column itself is not selected.
    /// </summary>
    public async Task<BookingReserva?> ObtenerPorTokenAsync(string token)
    {
        using var c = _db.OpenConnection();
        return await c.QueryFirstOrDefaultAsync<BookingReserva>(@"
            SELECT r.IdReserva, r.IdPagina, r.FechaInicio, r.FechaFin, r.ClienteNombre,
                   r.ClienteEmail, r.ClienteTelefono, r.Notas, r.Estado, r.FechaCreacion,
                   p.Titulo AS PaginaTitulo
            FROM ECRMP_BookingReservas r
            LEFT JOIN ECRMP_BookingPaginas p ON p.IdPagina = r.IdPagina
            WHERE r.TokenCancelacion = @t", new { t = token });
    }

    /// <summary>
    /// A null page id lists blocks for all pages. A non-null user keeps that user's blocks plus
    /// every page-specific block, whoever owns it.
    /// </summary>
    public async Task<IEnumerable<BookingBloqueoDto>> ListarBloqueosAsync(int? idPagina, string? usuario)
    {
        using var c = _db.OpenConnection();
        return await c.QueryAsync<BookingBloqueoDto>(@"
            SELECT IdBloqueo, IdPagina, Usuario, FechaInicio, FechaFin, Motivo
            FROM ECRMP_BookingBloqueos
            WHERE (@id IS NULL OR IdPagina = @id)
              AND (@u IS NULL OR Usuario = @u OR IdPagina IS NOT NULL)
            ORDER BY FechaInicio DESC",
            new { id = idPagina, u = usuario });
    }

    /// <summary>
    /// Dapper binds the parameters by matching property names on req, and the new IdBloqueo is
    /// returned.
    /// </summary>
    public async Task<int> CrearBloqueoAsync(BookingBloqueoReq req)
    {
        using var c = _db.OpenConnection();
        return await c.ExecuteScalarAsync<int>(@"
            INSERT INTO ECRMP_BookingBloqueos (IdPagina, Usuario, FechaInicio, FechaFin, Motivo)
            OUTPUT INSERTED.IdBloqueo
            VALUES (@IdPagina, @Usuario, @FechaInicio, @FechaFin, @Motivo)", req);
    }

    /// <summary>
    /// An id that doesn't exist deletes nothing and raises no error.
    /// </summary>
    public async Task EliminarBloqueoAsync(int idBloqueo)
    {
        using var c = _db.OpenConnection();
        await c.ExecuteAsync("DELETE FROM ECRMP_BookingBloqueos WHERE IdBloqueo = @id", new { id = idBloqueo });
    }

    /// <summary>
    /// Parses text in "hh:mm" form with the invariant culture; a null or malformed value falls
    /// back, so the fallback itself must be valid.
    /// </summary>
    private static TimeSpan ParseTime(string hhmm, string fallback)
    {
        return TimeSpan.TryParseExact(hhmm, @"hh\:mm", System.Globalization.CultureInfo.InvariantCulture, out var ts)
            ? ts
            : TimeSpan.ParseExact(fallback, @"hh\:mm", System.Globalization.CultureInfo.InvariantCulture);
    }

    /// <summary>
    /// Produces URL-safe Base64: the padding is removed and '+' and '/' are replaced by '-' and
    /// '_'.
    /// </summary>
    private static string GenerarTokenUrlSafe(int bytes)
    {
        using var rng = System.Security.Cryptography.RandomNumberGenerator.Create();
        var buf = new byte[bytes];
        rng.GetBytes(buf);
        return Convert.ToBase64String(buf)
            .TrimEnd('=')
            .Replace('+', '-')
            .Replace('/', '_');
    }
}
