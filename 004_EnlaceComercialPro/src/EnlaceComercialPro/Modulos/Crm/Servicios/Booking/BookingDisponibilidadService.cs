/*
 * Lists one day's free appointment slots for a booking page, books appointments and looks them up
 * or cancels them by token, and manages blocked periods. Listing and booking read the page row and
 * derive working hours, duration and buffer the same way. Both count as occupied any active
 * reservation on any page of the same user, padded by the buffer, and any block for this page or
 * user-wide block (IdPagina NULL). Booking repeats those checks under update locks inside a
 * repeatable-read transaction before inserting. The token it returns is the only key used later
 * for lookup and cancellation.
 */
using EnlaceComercialPro.Services.Crm;
using System;
using System.Linq;
using System.Security.Cryptography;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Booking;

public class BookingDisponibilidadService : IBookingDisponibilidadService
{
    private readonly ICrmDbContext _db;
    public BookingDisponibilidadService(ICrmDbContext db) { _db = db; }

    /// <summary>
    /// Returns DiaHabilitado=false when the page is missing or inactive, or the weekday is not
    /// configured; otherwise returns the enabled day with every free future slot.
    /// </summary>
    public async Task<DisponibilidadDiaDto> ObtenerDisponibilidadAsync(int idPagina, DateTime fecha)
    {
        using var cn = _db.OpenConnection();
        var p = await cn.QueryFirstOrDefaultAsync<BookingPagina>(
            "SELECT TOP 1 * FROM dbo.BookingPagina WHERE IdPagina=@id AND Activa=1", new { id = idPagina });
        if (p == null || !p.Activa) return new DisponibilidadDiaDto { Fecha = fecha.Date, DiaHabilitado = false };

        int diaSemana = (int)fecha.DayOfWeek; // Domingo 0
        // DiasSemana is a comma-separated list of DayOfWeek numbers; entries that do not parse are
        // ignored, so a null or empty list disables every day.
        var dias = (p.DiasSemana ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries);
        if (!dias.Any(d => int.TryParse(d.Trim(), out var x) && x == diaSemana))
            return new DisponibilidadDiaDto { Fecha = fecha.Date, DiaHabilitado = false };

        var hi = TryHHmm(p.HorarioInicio, "09:00");
        var hf = TryHHmm(p.HorarioFin, "18:00");
        // A non-positive duration falls back to 30 minutes, and a negative buffer counts as zero.
        int duracion = p.DuracionMinutos > 0 ? p.DuracionMinutos : 30;
        int buffer = Math.Max(0, p.BufferMinutos);
        var inicioLaboral = fecha.Date.Add(hi);
        var finLaboral = fecha.Date.Add(hf);

        // Ocupadas TANTO por reservas como por bloqueos (huecos).
        var ocupadas = (await cn.QueryAsync<(DateTime Inicio, DateTime Fin)>(
            @"SELECT FechaInicio, FechaFin FROM dbo.BookingReserva WITH (UPDLOCK, HOLDLOCK)
              WHERE IdPagina IN (SELECT IdPagina FROM dbo.BookingPagina WHERE Usuario=@u) AND Estado='Activa'
                AND FechaFin > @ini AND FechaInicio < @fin",
            new { u = p.Usuario,
                  ini = inicioLaboral.AddMinutes(-buffer),
                  fin = finLaboral.AddMinutes(buffer) })).ToList();

        // Blocks are not padded by the buffer, so only a direct overlap with a block excludes a
        // slot.
        var bloqueos = (await cn.QueryAsync<(DateTime Inicio, DateTime Fin)>(
            @"SELECT FechaInicio, FechaFin FROM dbo.BookingBloqueo WITH (UPDLOCK, HOLDLOCK)
              WHERE (IdPagina=@id OR (IdPagina IS NULL AND Usuario=@u))
                AND FechaFin > @ini AND FechaInicio < @fin",
            new { id = idPagina, u = p.Usuario,
                  ini = inicioLaboral,
                  fin = finLaboral })).ToList();

        var slots = new List<SlotDisponibleDto>();
        // Slots start every duration+buffer minutes and must end by closing time. With
        // 09:00–18:00, 30 min and a 10 min buffer, starts are 09:00, 09:40, …, 17:00 (13 slots);
        // 17:40 would end at 18:10 and stops the loop.
        for (var t = inicioLaboral; t.AddMinutes(duracion) <= finLaboral; t = t.AddMinutes(duracion + buffer))
        {
            var slotFin = t.AddMinutes(duracion);
            // A reservation blocks the range from its start minus the buffer to its end plus the
            // buffer. With an existing 10:00–10:30 booking and a 10 min buffer, 10:40–11:10 is
            // free (10:40 is not before 10:40), but 10:30–11:00 is taken.
            bool ocupado = ocupadas.Any(r => t < r.Fin.AddMinutes(buffer) && slotFin.AddMinutes(buffer) > r.Inicio)
                        || bloqueos.Any(b => t < b.Fin && slotFin > b.Inicio);
            // Slots starting at or before the current local time are dropped, so today's list
            // shrinks as the day passes.
            if (!ocupado && t > DateTime.Now)
                slots.Add(new SlotDisponibleDto { Inicio = t, Fin = slotFin, Etiqueta = $"{t:HH:mm} - {slotFin:HH:mm}" });
        }
        return new DisponibilidadDiaDto { Fecha = fecha.Date, DiaHabilitado = true, Slots = slots };
    }

    /// <summary>Reserva segura: valida rango/anticipación/disponibilidad (reservas y
    /// bloqueos con UPDLOCK dentro de la transacción) y hace el INSERT.
    /// Retorna (IdReserva, TokenGestion).</summary>
    public async Task<(int IdReserva, string TokenGestion)> CrearReservaSeguraAsync(BookingReserva req)
    {
        // Retry acotado por concurrencia (deadlock 1205) con transacción.
        for (int intento = 1; ; intento++)
        {
            // Each attempt opens its own connection and transaction, so a deadlock retry starts
            // from a clean state.
            using var cn = _db.OpenConnection();
            using var tx = cn.BeginTransaction(System.Data.IsolationLevel.RepeatableRead);
            try
            {
                var p = await cn.QueryFirstOrDefaultAsync<BookingPagina>(
                    "SELECT TOP 1 * FROM dbo.BookingPagina WHERE IdPagina=@id", new { id = req.IdPagina }, tx);
                if (p == null || p.DuracionMinutos <= 0) throw new BookingSlotException("Página inválida");
                if (!p.Activa) throw new BookingSlotException("El agendamiento no está activo");
                int duracion = p.DuracionMinutos;
                int buffer = Math.Max(0, p.BufferMinutos);
                // The client's end time is ignored and recomputed from the page duration.
                req.FechaFin = req.FechaInicio.AddMinutes(duracion);

                // 20.1 Validaciones de rango (400)
                if (req.FechaInicio <= DateTime.Now) throw new BookingSlotException("No se pueden reservar horarios pasados");
                int diaSemana = (int)req.FechaInicio.DayOfWeek;
                if (!(p.DiasSemana ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries)
                        .Any(d => int.TryParse(d.Trim(), out var x) && x == diaSemana))
                    throw new BookingSlotException("Día no disponible");
                var hi = TryHHmm(p.HorarioInicio, "09:00"); var hf = TryHHmm(p.HorarioFin, "18:00");
                // The appointment must start and end on the same calendar day and lie fully within
                // working hours.
                if (req.FechaInicio.Date != req.FechaFin.Date
                    || req.FechaInicio.TimeOfDay < hi || req.FechaFin.TimeOfDay > hf)
                    throw new BookingSlotException("La reserva debe estar dentro del horario laboral y no cruzar medianoche");
                // Alineación al slot (duración + buffer)
                var delta = req.FechaInicio.TimeOfDay - hi;
                // The start must be a whole number of duration+buffer steps after opening. With
                // 09:00, 30 and 10, 10:20 gives 80 % 40 = 0 and is accepted, while 10:30 gives 90
                // % 40 = 10 and is rejected.
                double totalMin = delta.TotalMinutes;
                if (req.FechaInicio.Second != 0 || (totalMin % (duracion + buffer)) != 0)
                    throw new BookingSlotException("El horario no coincide con los slots disponibles");

                // 20.2 Disponibilidad + INSERT
                var conflicto = await cn.ExecuteScalarAsync<int>(
                    @"SELECT 1 WHERE EXISTS (
                        SELECT 1 FROM dbo.BookingReserva WITH (UPDLOCK, HOLDLOCK)
                         WHERE IdPagina IN (SELECT IdPagina FROM dbo.BookingPagina WHERE Usuario=@u)
                           AND [Estado]=N'Activa'
                           AND FechaInicio < @finBuf AND FechaFin > @iniBuf)",
                    new { u = p.Usuario,
                          iniBuf = req.FechaInicio.AddMinutes(-buffer),
                          finBuf = req.FechaFin.AddMinutes(buffer) }, tx);
                // This check pads the requested range by the buffer on both sides, matching the
                // slot listing rule, and takes range locks so a concurrent insert into the same
                // range waits until commit.
                if (conflicto > 0) throw new BookingSlotException("Horario ya ocupado");

                var bloqueado = await cn.ExecuteScalarAsync<int>(
                    @"SELECT 1 WHERE EXISTS (
                        SELECT 1 FROM dbo.BookingBloqueo WITH (UPDLOCK, HOLDLOCK)
                         WHERE (IdPagina=@id OR (IdPagina IS NULL AND Usuario=@u))
                           AND FechaInicio < @fin AND FechaFin > @ini)",
                    new { id = req.IdPagina, u = p.Usuario, ini = req.FechaInicio, fin = req.FechaFin }, tx);
                if (bloqueado > 0) throw new BookingSlotException("El horario está bloqueado");

                // The token is generated before the insert and stored with the row; the caller
                // receives it only after the commit succeeds.
                var token = GenerarToken(16);
                var idReserva = await cn.ExecuteScalarAsync<int>(
                    @"INSERT INTO dbo.BookingReserva
                        (IdPagina, FechaInicio, FechaFin, ClienteNombre, ClienteEmail,
                         ClienteTelefono, Notas, [Estado], TokenGestion)
                      VALUES (@IdPagina,@FechaInicio,@FechaFin,@ClienteNombre,@ClienteEmail,
                              @ClienteTelefono,@Notas,N'Activa',@Token);
                      SELECT CAST(SCOPE_IDENTITY() AS INT);",
                    new { req.IdPagina, req.FechaInicio, req.FechaFin,
                          req.ClienteNombre, req.ClienteEmail, req.ClienteTelefono,
                          req.Notas, Token = token }, tx);

                tx.Commit();
                return (idReserva, token);
            }
            catch (Microsoft.Data.SqlClient.SqlException ex) when (ex.Number == 1205 && intento < 3)
            {
                // Rollback errors are swallowed here because the deadlock may already have ended
                // the transaction on the server.
                try { tx.Rollback(); } catch { }
                // Backoff grows linearly: 150 ms after the first deadlock and 300 ms after the
                // second. A third deadlock fails the when filter and reaches the general catch,
                // which rethrows it.
                await Task.Delay(150 * intento);
                continue;
            }
            catch
            {
                // Validation failures (BookingSlotException) also pass through here, so nothing is
                // written when a check fails.
                tx.Rollback();
                throw;
            }
        }
    }

    /// <summary>
    /// Only an active reservation changes state; an unknown token or an already cancelled booking
    /// returns false.
    /// </summary>
    public async Task<bool> CancelarPorTokenAsync(string token, string? motivo)
    {
        using var cn = _db.OpenConnection();
        return (await cn.ExecuteAsync(
            "UPDATE dbo.BookingReserva SET [Estado]=N'Cancelada', MotivoCancelacion=@m, FechaCancelacion=GETDATE() WHERE TokenGestion=@t AND [Estado]=N'Activa'",
            new { t = token, m = motivo })) > 0;
    }

    /// <summary>
    /// Returns the reservation in any state, including cancelled, or null when the token matches
    /// nothing.
    /// </summary>
    public async Task<BookingReserva?> ObtenerPorTokenAsync(string token)
    {
        using var cn = _db.OpenConnection();
        return await cn.QueryFirstOrDefaultAsync<BookingReserva>(
            "SELECT * FROM dbo.BookingReserva WHERE TokenGestion=@t", new { t = token });
    }

    // ---------- Bloqueos de horario (huecos en la agenda) ----------
    public async Task<IEnumerable<BookingBloqueoDto>> ListarBloqueosAsync(int? idPagina, string? usuario)
    {
        // With a null idPagina every block is returned, whatever the usuario; otherwise the result
        // holds the page's own blocks plus that user's user-wide blocks.
        using var cn = _db.OpenConnection();
        return await cn.QueryAsync<BookingBloqueoDto>(
            @"SELECT * FROM dbo.BookingBloqueo
              WHERE (@id IS NULL OR IdPagina=@id OR (IdPagina IS NULL AND Usuario=@u))
              ORDER BY FechaInicio",
            new { id = idPagina, u = usuario });
    }

    public async Task<int> CrearBloqueoAsync(BookingBloqueoReq req)
    {
        using var cn = _db.OpenConnection();
        // The request object is bound directly as the parameter set, and the new IdBloqueo is
        // returned via SCOPE_IDENTITY.
        return await cn.ExecuteScalarAsync<int>(
            @"INSERT INTO dbo.BookingBloqueo (IdPagina, Usuario, FechaInicio, FechaFin, Motivo, TelefonoCliente, Origen)
              VALUES (@IdPagina,@Usuario,@FechaInicio,@FechaFin,@Motivo,@TelefonoCliente,@Origen);
              SELECT CAST(SCOPE_IDENTITY() AS INT);", req);
    }

    /// <summary>
    /// With soloDe null the block is deleted unconditionally. Otherwise it is deleted only when its
    /// Origen equals soloDe or it is user-wide. A non-matching id deletes nothing and reports no
    /// error.
    /// </summary>
    public async Task EliminarBloqueoAsync(int idBloqueo, string? soloDe = null)
    {
        using var cn = _db.OpenConnection();
        await cn.ExecuteAsync(
            "DELETE FROM dbo.BookingBloqueo WHERE IdBloqueo=@id AND (@soloDe IS NULL OR Origen=@soloDe OR IdPagina IS NULL)",
            new { id = idBloqueo, soloDe });
    }

    /// <summary>
    /// Parses an "hh:mm" value with the invariant culture; a null or unparsable value uses the
    /// fallback, which must itself be a valid "hh:mm".
    /// </summary>
    static TimeSpan TryHHmm(string? hhmm, string fallback)
        => TimeSpan.TryParseExact(hhmm, "hh\\:mm", System.Globalization.CultureInfo.InvariantCulture, out var t) ? t
            : TimeSpan.ParseExact(fallback, "hh\\:mm", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.TimeSpanStyles.None);

    /// <summary>
    /// Draws the given number of cryptographically random bytes and encodes them as URL-safe Base64
    /// without padding. For example, 16 bytes give 24 Base64 characters, of which the trailing "=="
    /// is dropped, leaving 22.
    /// </summary>
    static string GenerarToken(int bytes)
    {
        using var rng = RandomNumberGenerator.Create();
        var b = new byte[bytes];
        rng.GetBytes(b);
        return Convert.ToBase64String(b)
            .TrimEnd('=').Replace('+', '-').Replace('/', '_');
    }
}
