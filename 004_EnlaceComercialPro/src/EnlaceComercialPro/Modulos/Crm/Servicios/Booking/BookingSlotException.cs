/*
 * Defines a sealed exception that passes its message to InvalidOperationException, so handlers for
 * that base type also catch it.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Booking;

/// <summary>
/// Excepción de negocio que se lanza cuando un evento preexistente se solapa
/// con la ventana solicitada para la visita.
/// </summary>
public sealed class BookingSlotException : InvalidOperationException
{
    public BookingSlotException(string mensaje) : base(mensaje)
    {
    }
}
