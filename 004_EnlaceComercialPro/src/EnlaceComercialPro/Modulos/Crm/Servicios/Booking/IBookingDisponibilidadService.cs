/*
 * Declares public booking: one day's slots for a page, reserving a slot, and reading or cancelling
 * that reservation by the token returned at creation. It also covers admin management of
 * availability blocks. That token is the only handle the token-based methods take.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Booking;

/// <summary>Calcula los slots disponibles (3 capas) y crea reservas con control
/// de concurrencia atómico (la constraint UNIQUE es la base de la garantía).</summary>
public interface IBookingDisponibilidadService
{
    Task<DisponibilidadDiaDto> ObtenerDisponibilidadAsync(int idPagina, DateTime fecha);

    /// <summary>Re-valida atómicamente y crea la reserva. Devuelve (idReserva, token).
    /// Lanza excepción si el slot ya no está disponible.</summary>
    Task<(int IdReserva, string TokenGestion)> CrearReservaSeguraAsync(BookingReserva req);

    /// <summary>Cancela la reserva activa del token (libera el slot). True si canceló.</summary>
    Task<bool> CancelarPorTokenAsync(string token, string? motivo);

    /// <summary>
    /// The result is nullable, so callers must handle a token that resolves to no reservation.
    /// </summary>
    Task<BookingReserva?> ObtenerPorTokenAsync(string token);

    /// <summary>Bloqueos de disponibilidad (§7.7e): licencias GLP y períodos propios.</summary>
    Task<IEnumerable<BookingBloqueoDto>> ListarBloqueosAsync(int? idPagina, string? usuario);
    Task<int> CrearBloqueoAsync(BookingBloqueoReq req);
    /// <summary>
    /// soloDe defaults to null, like the other optional owner filters in this contract.
    /// </summary>
    Task EliminarBloqueoAsync(int idBloqueo, string? soloDe = null);
}
