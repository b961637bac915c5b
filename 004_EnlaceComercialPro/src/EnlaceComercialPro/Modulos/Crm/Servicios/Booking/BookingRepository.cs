/*
 * Reads and writes booking pages, their reservations and sales territories in SQL Server through
 * Dapper. Each method opens its own connection from the injected context and disposes it when it
 * returns. Most page and reservation queries take an optional owner filter written as "@x IS NULL
 * OR column = @x": null skips the filter, and a value keeps only rows with that UsuarioSSO. Save
 * methods update when the request has a positive ID, insert otherwise, and return the row's ID.
 * The methods share no state besides the context, so they can be called in any order.
 */
using EnlaceComercialPro.Services.Crm;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Datos;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Booking
{
    // Implementacion Dapper del CRUD de paginas de reserva.
    public class BookingRepository : IBookingRepository
    {
        /// <summary>
        /// Connection source only; no connection is held between calls.
        /// </summary>
        private readonly ICrmDbContext _db;
        public BookingRepository(ICrmDbContext db) { _db = db; }

        public async Task<IEnumerable<BookingPagina>> ListarPaginasAsync(string usuario)
        {
            using IDbConnection c = _db.OpenConnection();
            // An empty string becomes null, so "" lists every page instead of matching only pages
            // whose UsuarioSSO is empty. Newest pages come first.
            return await c.QueryAsync<BookingPagina>("SELECT * FROM Crm_BookingPaginas WHERE (@usuario IS NULL OR UsuarioSSO = @usuario) ORDER BY DateCreated DESC", new { usuario = string.IsNullOrEmpty(usuario) ? null : usuario });
        }

        public async Task<BookingPagina> GetPaginaAsync(int id, string soloDe = null)
        {
            using IDbConnection c = _db.OpenConnection();
            // With soloDe set, a page owned by someone else returns null, just like a missing ID,
            // so callers cannot tell the two cases apart.
            return await c.QueryFirstOrDefaultAsync<BookingPagina>("SELECT * FROM Crm_BookingPaginas WHERE ID = @id AND (@soloDe IS NULL OR UsuarioSSO = @soloDe)", new { id, soloDe });
        }

        public async Task<BookingPagina> GetPaginaPorSlugAsync(string slug)
        {
            using IDbConnection c = _db.OpenConnection();
            // There is no owner filter here. Returns null when no page has this slug, and the
            // first row found if several share it.
            return await c.QueryFirstOrDefaultAsync<BookingPagina>("SELECT * FROM Crm_BookingPaginas WHERE Slug = @slug", new { slug });
        }

        public async Task<int> GuardarPaginaAsync(BookingPaginaReq req)
        {
            const string UPD = @"UPDATE Crm_BookingPaginas SET Slug = @Slug, UsuarioSSO = @UsuarioSSO, JefeSSO = @JefeSSO, Nombre = @Nombre, DescripcionHtml = @DescripcionHtml,
 DuracionMinutos = @DuracionMinutos, BufferMinutos = @BufferMinutos, AnticipacionMinimaHoras = @AnticipacionMinimaHoras, VentanaDiasDisponibles = @VentanaDiasDisponibles,
 HoraInicioJornada = @HoraInicioJornada, HoraFinJornada = @HoraFinJornada, IntervaloSlots = @IntervaloSlots, DiasHabiles = @DiasHabiles, CapacidadMaxima = @CapacidadMaxima,
 HabilitarAsignacionCiega = @HabilitarAsignacionCiega, ConfirmacionAutomatica = @ConfirmacionAutomatica, PlantillaIdConfirmacion = @PlantillaIdConfirmacion, CrearTarea = @CrearTarea,
 Activa = @Activa, DateUpdated = GETDATE() WHERE ID = @IdPagina";
            const string INS = @"INSERT INTO Crm_BookingPaginas (Slug, UsuarioSSO, JefeSSO, Nombre, DescripcionHtml, DuracionMinutos, BufferMinutos, AnticipacionMinimaHoras, VentanaDiasDisponibles,
 HoraInicioJornada, HoraFinJornada, IntervaloSlots, DiasHabiles, CapacidadMaxima, HabilitarAsignacionCiega, ConfirmacionAutomatica, PlantillaIdConfirmacion, CrearTarea, Activa)
 VALUES (@Slug, @UsuarioSSO, @JefeSSO, @Nombre, @DescripcionHtml, @DuracionMinutos, @BufferMinutos, @AnticipacionMinimaHoras, @VentanaDiasDisponibles,
 @HoraInicioJornada, @HoraFinJornada, @IntervaloSlots, @DiasHabiles, @CapacidadMaxima, @HabilitarAsignacionCiega, @ConfirmacionAutomatica, @PlantillaIdConfirmacion, @CrearTarea, @Activa);
 SELECT CAST(SCOPE_IDENTITY() AS INT);";
            using IDbConnection c = _db.OpenConnection();
            // A null, zero or negative IdPagina counts as new. On update the given ID is returned
            // even if no row matched, because the affected count is not checked.
            if (req.IdPagina.HasValue && req.IdPagina.Value > 0) { await c.ExecuteAsync(UPD, req); return req.IdPagina.Value; }
            // The INSERT batch ends with SELECT SCOPE_IDENTITY, so ExecuteScalar returns the new
            // page's identity, for example 42.
            return await c.ExecuteScalarAsync<int>(INS, req);
        }

        public async Task EliminarPaginaAsync(int id, string soloDe = null)
        {
            // Availability rows are deleted before the page in one batch. With soloDe set, both
            // statements only remove rows when the page belongs to that owner, so another owner's
            // page and its availability stay in place.
            const string DT = "DELETE FROM Crm_BookingDisponibilidad WHERE IdPagina = @id AND (@soloDe IS NULL OR IdPagina IN (SELECT ID FROM Crm_BookingPaginas WHERE ID = @id AND UsuarioSSO = @soloDe)); DELETE FROM Crm_BookingPaginas WHERE ID = @id AND (@soloDe IS NULL OR UsuarioSSO = @soloDe);";
            using IDbConnection c = _db.OpenConnection();
            await c.ExecuteAsync(DT, new { id, soloDe });
            // Runs after the page delete and removes every reservation whose page no longer
            // exists, across all pages; the statement uses neither parameter passed.
            await c.ExecuteAsync("DELETE FROM Crm_BookingReservas WHERE IdPagina NOT IN (SELECT ID FROM Crm_BookingPaginas);", new { id, soloDe });
        }

        public async Task<IEnumerable<BookingReserva>> ListarReservasAsync(int? idPagina, string soloDe = null)
        {
            using IDbConnection c = _db.OpenConnection();
            // The inner join leaves out reservations whose page is gone. Results are sorted by
            // start time, earliest first. A null idPagina lists reservations from all pages.
            return await c.QueryAsync<BookingReserva>("SELECT r.* FROM Crm_BookingReservas r INNER JOIN Crm_BookingPaginas p ON p.ID = r.IdPagina WHERE (@idPagina IS NULL OR r.IdPagina = @idPagina) AND (@soloDe IS NULL OR p.UsuarioSSO = @soloDe) ORDER BY r.FechaInicioUTC", new { idPagina, soloDe });
        }

        public async Task<bool> CancelarReservaAsync(int id)
        {
            using IDbConnection c = _db.OpenConnection();
            // Sets Estado to 2 without checking the owner or the current state. Returns true
            // whenever a row with this ID exists, so cancelling twice still returns true.
            int n = await c.ExecuteAsync("UPDATE Crm_BookingReservas SET Estado = 2, DateUpdated = GETDATE() WHERE ID = @id", new { id });
            return n > 0;
        }

        public async Task<(int Fecha, int Total)> ContarRecientesAsync(int idPagina, string email)
        {
            using IDbConnection c = _db.OpenConnection();
            // The tuple is filled by position. Fecha counts this contact's reservations on the
            // page that start now or later. Total counts those starting within the last 24 hours
            // or later, so Total is always at least Fecha. Both use UTC. For example, one
            // reservation that started 3 hours ago and one tomorrow give (1, 2).
            return await c.QueryFirstAsync<(int, int)>("SELECT (SELECT COUNT(*) FROM Crm_BookingReservas WHERE IdPagina = @p AND EmailContacto = @e AND FechaInicioUTC >= GETUTCDATE()), (SELECT COUNT(*) FROM Crm_BookingReservas WHERE IdPagina = @p AND EmailContacto = @e AND FechaInicioUTC >= DATEADD(DAY,-1,GETUTCDATE()))", new { e = email, p = idPagina });
        }

        public async Task<string> DuenoDeReservaAsync(int idReserva)
        {
            using IDbConnection c = _db.OpenConnection();
            // Returns null when the reservation does not exist or its page has been removed.
            return await c.QueryFirstOrDefaultAsync<string>("SELECT p.UsuarioSSO FROM Crm_BookingReservas r INNER JOIN Crm_BookingPaginas p ON p.ID = r.IdPagina WHERE r.ID = @idReserva", new { idReserva });
        }

        // --- Territorios ---

        public async Task<IEnumerable<Territorio>> ListarTerritoriosAsync()
        {
            using IDbConnection c = _db.OpenConnection();
            // Territories have no owner filter and are sorted by name.
            return await c.QueryAsync<Territorio>("SELECT * FROM Booking_Territorios ORDER BY Nombre");
        }

        public async Task<Territorio> GetTerritorioAsync(int id)
        {
            using IDbConnection c = _db.OpenConnection();
            return await c.QueryFirstOrDefaultAsync<Territorio>("SELECT * FROM Booking_Territorios WHERE ID = @id", new { id });
        }

        public async Task<int> GuardarTerritorioAsync(TerritorioReq req)
        {
            const string UPD = @"UPDATE Booking_Territorios SET Nombre = @Nombre, Descripcion = @Descripcion, PlantillaEmailId = @PlantillaEmailId, PlantillaAsuntoPersonalizada = @PlantillaAsuntoPersonalizada, Notificacion_Email = @Notificacion_Email, Notificacion_WebPanelActivo = @Notificacion_WebPanelActivo, Notificacion_EliminarAutomaticamente = @Notificacion_EliminarAutomaticamente, Activo = @Activo WHERE ID = @IdTerritorio";
            const string INS = @"INSERT INTO Booking_Territorios (Nombre, Descripcion, PlantillaEmailId, PlantillaAsuntoPersonalizada, Notificacion_Email, Notificacion_WebPanelActivo, Notificacion_EliminarAutomaticamente, Activo) VALUES (@Nombre, @Descripcion, @PlantillaEmailId, @PlantillaAsuntoPersonalizada, @Notificacion_Email, @Notificacion_WebPanelActivo, @Notificacion_EliminarAutomaticamente, @Activo); SELECT CAST(SCOPE_IDENTITY() AS INT);";
            using IDbConnection c = _db.OpenConnection();
            // Follows the same upsert rule as pages: a null or non-positive IdTerritorio means
            // insert, and on update the given ID is returned unchecked.
            if (req.IdTerritorio.HasValue && req.IdTerritorio.Value > 0)
            {
                await c.ExecuteAsync(UPD, req);
                return req.IdTerritorio.Value;
            }
            return await c.ExecuteScalarAsync<int>(INS, req);
        }

        public async Task EliminarTerritorioAsync(int id)
        {
            using IDbConnection c = _db.OpenConnection();
            // Deleting an unknown ID affects no rows and raises no error. No other rows are
            // removed with the territory.
            await c.ExecuteAsync("DELETE FROM Booking_Territorios WHERE ID = @id", new { id });
        }
    }
}
