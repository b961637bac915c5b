// Written from CotizacionPdfService: note lines starting with this marker are internal and left
// out of the customer's view of a quote. The marker's text is not in the source.
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;

public static class MensajesConstructorCotizaciones
{
    public const string MarcadorClienteIni = "[INTERNO]";
}
