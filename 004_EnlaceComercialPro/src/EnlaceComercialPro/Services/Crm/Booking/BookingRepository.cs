/*
 * Provides Dapper data access for booking pages, their reservations and territories over the
 * injected CRM context. Each method opens its own connection, runs one or two SQL statements and
 * disposes the connection when it returns, so no state is shared between calls. The save methods
 * treat a positive id as an update and any other value as an insert, which returns the new
 * identity through OUTPUT INSERTED. Reservations are always created as CONFIRMADA, and cancelling
 * only changes that state. That state is the column the reminder scan filters on.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Booking;

/// <summary>
/// Repositorio de Booking (scheduling pages) con Dapper sobre ICrmDbContext.
/// Lee de las tablas ECRMP_BookingPaginas / ECRMP_BookingReservas.
/// </summary>
public class BookingRepository : IBookingRepository
{
    private readonly ICrmDbContext _db;

    public BookingRepository(ICrmDbContext db) => _db = db;

    // ---------------- Paginas ----------------

    public async Task<IEnumerable<BookingPagina>> ListarPaginasAsync(string? usuario)
    {
        using var c = _db.OpenConnection();
        const string sql = @"
                SELECT IdPagina, Usuario, Slug, Titulo, Descripcion, DuracionMinutos, BufferMinutos,
                       HorarioInicio, HorarioFin, DiasSemana, Activa, Color
                FROM ECRMP_BookingPaginas
                WHERE (@usuario IS NULL OR Usuario = @usuario)
                ORDER BY Activa DESC, Titulo";
        // A blank or whitespace user becomes null, which makes the @usuario IS NULL branch return
        // every user's pages. Results list active pages first, then sort by title.
        return await c.QueryAsync<BookingPagina>(sql, new { usuario = string.IsNullOrWhiteSpace(usuario) ? null : usuario });
    }

    public async Task<BookingPagina?> GetPaginaAsync(int id)
    {
        using var c = _db.OpenConnection();
        const string sql = @"SELECT IdPagina, Usuario, Slug, Titulo, Descripcion, DuracionMinutos, BufferMinutos,
                         HorarioInicio, HorarioFin, DiasSemana, Activa, Color
                  FROM ECRMP_BookingPaginas WHERE IdPagina = @id";
        // Returns null when no page has that id.
        return await c.QueryFirstOrDefaultAsync<BookingPagina>(sql, new { id });
    }

    public async Task<BookingPagina?> GetPaginaPorSlugAsync(string slug)
    {
        using var c = _db.OpenConnection();
        const string sql = @"SELECT IdPagina, Usuario, Slug, Titulo, Descripcion, DuracionMinutos, BufferMinutos,
                         HorarioInicio, HorarioFin, DiasSemana, Activa, Color
                  FROM ECRMP_BookingPaginas WHERE Slug = @slug AND Activa = 1";
        // Only active pages resolve by slug, so an inactive page returns null even though its row
        // exists. With no ORDER BY, duplicate slugs give no fixed choice of row.
        return await c.QueryFirstOrDefaultAsync<BookingPagina>(sql, new { slug });
    }

    public async Task<int> GuardarPaginaAsync(BookingPaginaReq req)
    {
        using var c = _db.OpenConnection();
        // A null, zero or negative IdPagina falls through to the insert. For example, IdPagina = 0
        // creates a new page rather than updating one.
        if (req.IdPagina.HasValue && req.IdPagina > 0)
        {
            const string upd = @"
                    UPDATE ECRMP_BookingPaginas SET
                        Usuario = @Usuario, Slug = @Slug, Titulo = @Titulo, Descripcion = @Descripcion,
                        DuracionMinutos = @DuracionMinutos, BufferMinutos = @BufferMinutos,
                        HorarioInicio = @HorarioInicio, HorarioFin = @HorarioFin,
                        DiasSemana = @DiasSemana, Activa = @Activa, Color = @Color
                    WHERE IdPagina = @IdPagina";
            // When no row matches the id, the update changes nothing, yet the given id is still
            // returned as if it had been saved.
            await c.ExecuteAsync(upd, req);
            return req.IdPagina.Value;
        }
        const string ins = @"
                    INSERT INTO ECRMP_BookingPaginas
                        (Usuario, Slug, Titulo, Descripcion, DuracionMinutos, BufferMinutos,
                         HorarioInicio, HorarioFin, DiasSemana, Activa, Color)
                    OUTPUT INSERTED.IdPagina
                    VALUES (@Usuario, @Slug, @Titulo, @Descripcion, @DuracionMinutos, @BufferMinutos,
                            @HorarioInicio, @HorarioFin, @DiasSemana, @Activa, @Color)";
        // OUTPUT INSERTED.IdPagina sends back the generated key in the same statement, and
        // ExecuteScalarAsync reads it as the return value.
        return await c.ExecuteScalarAsync<int>(ins, req);
    }

    public async Task EliminarPaginaAsync(int id)
    {
        using var c = _db.OpenConnection();
        // Borramos también las reservas de la página.
        await c.ExecuteAsync("DELETE FROM ECRMP_BookingReservas WHERE IdPagina = @id", new { id });
        // The reservations are deleted first so that no reservation row is left referring to a
        // page that is gone.
        await c.ExecuteAsync("DELETE FROM ECRMP_BookingPaginas WHERE IdPagina = @id", new { id });
    }

    // ---------------- Reservas ----------------

    public async Task<IEnumerable<BookingReserva>> ListarReservasAsync(int? idPagina)
    {
        using var c = _db.OpenConnection();
        const string sql = @"
                SELECT r.IdReserva, r.IdPagina, r.FechaInicio, r.FechaFin, r.ClienteNombre,
                       r.ClienteEmail, r.ClienteTelefono, r.Notas, r.Estado, r.FechaCreacion,
                       p.Titulo AS PaginaTitulo
                FROM ECRMP_BookingReservas r
                LEFT JOIN ECRMP_BookingPaginas p ON p.IdPagina = r.IdPagina
                WHERE (@idPagina IS NULL OR r.IdPagina = @idPagina)
                ORDER BY r.FechaInicio DESC";
        // The LEFT JOIN keeps reservations whose page no longer exists, with PaginaTitulo null. A
        // null idPagina lists reservations from all pages, with the latest start first.
        return await c.QueryAsync<BookingReserva>(sql, new { idPagina });
    }

    public async Task<int> CrearReservaAsync(BookingReserva r)
    {
        using var c = _db.OpenConnection();
        const string sql = @"
                INSERT INTO ECRMP_BookingReservas
                    (IdPagina, FechaInicio, FechaFin, ClienteNombre, ClienteEmail, ClienteTelefono, Notas, Estado, FechaCreacion)
                OUTPUT INSERTED.IdReserva
                VALUES (@IdPagina, @FechaInicio, @FechaFin, @ClienteNombre, @ClienteEmail, @ClienteTelefono, @Notas, 'CONFIRMADA', GETDATE())";
        // Any Estado or FechaCreacion on the incoming object is ignored. Every new reservation is
        // stored as CONFIRMADA with the server's current time, and nothing here checks whether it
        // overlaps existing bookings.
        return await c.ExecuteScalarAsync<int>(sql, r);
    }

    public async Task CancelarReservaAsync(int id)
    {
        using var c = _db.OpenConnection();
        // The row is kept, and the CANCELADA state takes it out of the reminder query, which only
        // accepts CONFIRMADA. An unknown id updates nothing and raises no error.
        await c.ExecuteAsync("UPDATE ECRMP_BookingReservas SET Estado = 'CANCELADA' WHERE IdReserva = @id", new { id });
    }

    // ---------------- Territorios ----------------
    // CRUD sobre ECRMP_Territorios.

    public async Task<IEnumerable<Territorio>> ListarTerritoriosAsync()
    {
        using var c = _db.OpenConnection();
        const string sql = @"
                SELECT IdTerritorio, Nombre, Descripcion, Estados, Ciudades, CodigosPostales,
                       UsuarioPrimario, UsuariosSecundarios, Activo
                FROM ECRMP_Territorios
                ORDER BY Activo DESC, Nombre";
        // Returns every territory, active or not, with active ones first and then sorted by name.
        return await c.QueryAsync<Territorio>(sql);
    }

    public async Task<Territorio?> GetTerritorioAsync(int id)
    {
        using var c = _db.OpenConnection();
        const string sql = @"
                SELECT IdTerritorio, Nombre, Descripcion, Estados, Ciudades, CodigosPostales,
                       UsuarioPrimario, UsuariosSecundarios, Activo
                FROM ECRMP_Territorios WHERE IdTerritorio = @id";
        // Returns null when no territory has that id.
        return await c.QueryFirstOrDefaultAsync<Territorio>(sql, new { id });
    }

    public async Task<int> GuardarTerritorioAsync(TerritorioReq req)
    {
        using var c = _db.OpenConnection();
        // Uses the same rule as pages: only a positive IdTerritorio updates, and anything else
        // inserts a new territory.
        if (req.IdTerritorio.HasValue && req.IdTerritorio > 0)
        {
            const string upd = @"
                    UPDATE ECRMP_Territorios SET
                        Nombre = @Nombre, Descripcion = @Descripcion, Estados = @Estados,
                        Ciudades = @Ciudades, CodigosPostales = @CodigosPostales,
                        UsuarioPrimario = @UsuarioPrimario, UsuariosSecundarios = @UsuariosSecundarios,
                        Activo = @Activo
                    WHERE IdTerritorio = @IdTerritorio";
            await c.ExecuteAsync(upd, req);
            // The caller's id is returned even if the update matched no row.
            return req.IdTerritorio.Value;
        }
        const string ins = @"
                    INSERT INTO ECRMP_Territorios
                        (Nombre, Descripcion, Estados, Ciudades, CodigosPostales, UsuarioPrimario, UsuariosSecundarios, Activo)
                    OUTPUT INSERTED.IdTerritorio
                    VALUES (@Nombre, @Descripcion, @Estados, @Ciudades, @CodigosPostales, @UsuarioPrimario, @UsuariosSecundarios, @Activo)";
        // Returns the IdTerritorio generated for the new row.
        return await c.ExecuteScalarAsync<int>(ins, req);
    }

    public async Task EliminarTerritorioAsync(int id)
    {
        using var c = _db.OpenConnection();
        // Deleting an id that does not exist affects no rows and raises no error.
        await c.ExecuteAsync("DELETE FROM ECRMP_Territorios WHERE IdTerritorio = @id", new { id });
    }
}
