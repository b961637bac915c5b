/*
 * Compile-only stand-in for the SQL of the Carta Porte pieces whose text is not in the source
 * (customer address, issuer, orphan-origin probe, document header and lines, trailer catalogue,
 * gross-weight recalculation, waybill deletion, the Cfdi33Compras/TimbradoCfdi complement reads;
 * the waybill list, the customer's stamping level, the waybill save, the freight invoice, the
 * Carta Porte vehicle catalogue save, and the route tariff's routes, tariff, grouping, high-sierra
 * postal codes, provider kilometres and destination note).
 * Every member answers "", so those jobs do not run here.
 */
namespace EnlaceComercialPro.Modulos.Tms.Servicios;

internal static class CartaPorteSql
{
    internal static string ClienteDireccion => "";
    internal static string ConfigCartaPorte => "";
    internal static string SondaOrigenesHuerfanos => "";
    internal static string EncabezadoDocumento => "";
    internal static string PartidasDocumento => "";
    internal static string Remolques => "";
    internal static string PesoBruto => "";
    internal static string Eliminar => "";
    internal static string LeerDocumento => "";
    internal static string LeerInventMovId => "";
    internal static string ContarRefsComplementos => "";
    internal static string LeerInventMovsDocumento => "";
    internal static string LeerComplementoActivo => "";
    internal static string LeerRefComplemento => "";
    internal static string CrearRefComplemento => "";
    internal static string EnlazarRefComplemento => "";
    internal static string LeerClaveGlobalDoc => "";
    internal static string ListaCartasPorte => "";
    internal static string NivelTimbradoCliente => "";
    internal static string GuardarCartaPorte => "";
    internal static string CrearFacturaFlete => "";
    internal static string GuardarVehiculo => "";
    internal static string RutasTarifa => "";
    internal static string TarifaVigente => "";
    internal static string CodigoAgrupacion => "";
    internal static string CpsAltaSierra => "";
    internal static string KmRuta => "";
    internal static string Destinacion => "";
}
