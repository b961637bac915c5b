/*
 * Constant texts for the autofacturación rules: the messages shown to the customer and the JSON
 * property names read from the bridge's reply.
 */
namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

public static partial class ReglasAutofacturacion
{
    /// <summary>Mensajes al cliente que usan las reglas.</summary>
    private static class Motivos
    {
        /// <summary>
        /// FolioInvalido and BridgeNoTimbro copy constants of the enclosing class, so both names
        /// yield one text, and those outer members must stay const.
        /// </summary>
        public const string FolioInvalido = ReglasAutofacturacion.FolioInvalido;
        public const string RfcPublicoGeneral = "Este ticket es de público general; no se puede facturar a un RFC desde aquí.";
        public const string BridgeNoTimbro = ReglasAutofacturacion.BridgeNoTimbro;
        public const string ExitoTimbrado = "Factura generada correctamente.";
        public const string XmlNoEnCarpeta = "El XML del CFDI no está disponible.";
        public const string PdfNoEnCarpeta = "El PDF del CFDI no está disponible.";
    }

    /// <summary>Propiedades JSON de la respuesta del bridge.</summary>
    private static class Campos
    {
        /// <summary>
        /// documentId is camel case while the other names are snake case.
        /// </summary>
        public const string Ok = "ok";
        public const string MensajeUsuario = "mensaje_usuario";
        public const string Error = "error";
        public const string CfdiXml = "cfdi_xml";
        public const string DocumentId = "documentId";
    }
}
