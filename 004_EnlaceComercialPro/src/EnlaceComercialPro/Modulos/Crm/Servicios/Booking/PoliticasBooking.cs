namespace EnlaceComercialPro.Modulos.Crm.Servicios.Booking;

/// <summary>
/// Booking-page rules the public booking controller applies (written from BookPublicoController): how
/// many days ahead a slot may be booked. The source carries no value for it; 90 days is this build's choice.
/// </summary>
public static class PoliticasBooking
{
    public const int DiasMaxAntelacion = 90;
}
