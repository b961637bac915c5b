/*
 * Handles data access for booking pages, reservations and territories. Most page and reservation
 * reads and deletes take an optional soloDe. Pages can be fetched by id or by slug.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Booking;

public interface IBookingRepository
{
    Task<IEnumerable<BookingPagina>> ListarPaginasAsync(string? soloDe);
    Task<BookingPagina?> GetPaginaAsync(int id, string? soloDe = null);
    /// <summary>
    /// Takes no soloDe, unlike GetPaginaAsync, so a lookup by slug is not narrowed by it.
    /// </summary>
    Task<BookingPagina?> GetPaginaPorSlugAsync(string slug);
    Task<int> GuardarPaginaAsync(BookingPaginaReq req);
    Task EliminarPaginaAsync(int id, string? soloDe = null);
    Task<IEnumerable<BookingReserva>> ListarReservasAsync(int? idPagina, string? soloDe = null);
    /// <summary>
    /// The bool tells the caller whether a reservation was cancelled.
    /// </summary>
    Task<bool> CancelarReservaAsync(int id);
    Task<(int Fecha, int Total)> ContarRecientesAsync(int idPagina, string email);

    // Asignación de dueño. Devuelve el login dueño para
    // que el propietario no-admin pueda acotar la lectura (vacío = nadie asignado).
    Task<string> DuenoDeReservaAsync(int idReserva);
    // Territorios.
    Task<IEnumerable<Territorio>> ListarTerritoriosAsync();
    Task<Territorio?> GetTerritorioAsync(int id);
    Task<int> GuardarTerritorioAsync(TerritorioReq req);
    Task EliminarTerritorioAsync(int id);
}
