namespace EnlaceComercialPro.Modulos.Crm.Servicios.Booking;

/// <summary>The notice kinds EnviarNotificacionAsync switches on, and the iCalendar line limit (RFC 5545, 75 octets).</summary>
public partial class BookingNotificacionesService
{
    private const string TipoConfirmacion = "Confirmacion";
    private const string TipoRecordatorio = "Recordatorio";
    private const string TipoCancelacion = "Cancelacion";
    private const int RfcTamanoMaximoLinea = 75;
}
