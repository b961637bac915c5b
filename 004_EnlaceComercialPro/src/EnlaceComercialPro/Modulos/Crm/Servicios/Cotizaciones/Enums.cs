// Status, document-type and template-mode values as the Crm code stores and compares them
// (written from CotizacionPdfService's calls; the values are the ones the controllers and SQL use).
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;

public static class Enums
{
    public static class CotizacionEstatus
    {
        public const string Borrador = "BORRADOR";
        public const string Enviada = "ENVIADA";
        public const string Aceptada = "ACEPTADA";
        public const string Rechazada = "RECHAZADA";
    }

    public static class TipoDocumento
    {
        public const string Cotizacion = "COTIZACION";
    }

    public static class ModoPlantillaDoc
    {
        public const string ComponentesWeb = "ASISTIDO";
        public const string HtmlScriban = "AVANZADO";
    }
}
