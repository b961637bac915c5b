/*
 * Declares one immutable positional record that carries receipt header values and compares by
 * value across all its fields.
 */
namespace EnlaceComercialPro.Modulos.Facturacion.Servicios
{
    /// <summary>
    /// Dates are kept as unparsed strings; only TipoCambioP and Monto are decimals.
    /// </summary>
    public sealed record RepCabecera(string Serie, string Folio, string Fecha, string Sello, string NoCertificado, string Certificado, string LugarExpedicion, string EmisorRfc, string EmisorNombre, string EmisorRegimen, string ReceptorRfc, string ReceptorNombre, string ReceptorCp, string ReceptorRegimen, string FechaPago, string FormaDePagoP, string MonedaP, decimal TipoCambioP, decimal Monto, string NumOperacion, string Uuid, string FechaTimbrado, string SelloSAT, string NoCertificadoSAT, string RfcProvCertif);
}
