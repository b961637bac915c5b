/*
 * Data access for booking pages, reservations and territories. Pages can be found by id or slug
 * and listed optionally per user, and reservations can be listed optionally per page.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Booking;

public interface IBookingRepository
{
    // Páginas de reservación
    Task<IEnumerable<BookingPagina>> ListarPaginasAsync(string? usuario);
    Task<BookingPagina?> GetPaginaAsync(int id);
    Task<BookingPagina?> GetPaginaPorSlugAsync(string slug);
    Task<int> GuardarPaginaAsync(BookingPaginaReq req);
    Task EliminarPaginaAsync(int id);

    // Reservas
    Task<IEnumerable<BookingReserva>> ListarReservasAsync(int? idPagina);
    /// <summary>
    /// Takes a full BookingReserva rather than a request type, unlike the page and territory saves.
    /// </summary>
    Task<int> CrearReservaAsync(BookingReserva r);
    Task CancelarReservaAsync(int id);

    // Territorios
    Task<IEnumerable<Territorio>> ListarTerritoriosAsync();
    Task<Territorio?> GetTerritorioAsync(int id);
    Task<int> GuardarTerritorioAsync(TerritorioReq req);
    Task EliminarTerritorioAsync(int id);
}
