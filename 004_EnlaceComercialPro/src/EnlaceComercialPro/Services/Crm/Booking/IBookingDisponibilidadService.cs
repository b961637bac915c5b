using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Booking;

public interface IBookingDisponibilidadService
{
    Task<DisponibilidadDiaDto> ObtenerDisponibilidadAsync(int idPagina, DateTime fecha);
    /// <summary>
    /// Returns the new id and a token. The token is what CancelarPorTokenAsync and
    /// ObtenerPorTokenAsync take later.
    /// </summary>
    Task<(int id, string token)> CrearReservaSeguraAsync(BookingReserva req);
    Task<bool> CancelarPorTokenAsync(string token, string motivo);

    /// <summary>Reserva activa o cancelada-por-reagenda del token (null si no existe). Para el portal público /booking/m/{token}.</summary>
    Task<BookingReserva?> ObtenerPorTokenAsync(string token);

    Task<IEnumerable<BookingBloqueoDto>> ListarBloqueosAsync(int? idPagina, string? usuario);
    Task<int> CrearBloqueoAsync(BookingBloqueoReq req);
    Task EliminarBloqueoAsync(int idBloqueo);
}
