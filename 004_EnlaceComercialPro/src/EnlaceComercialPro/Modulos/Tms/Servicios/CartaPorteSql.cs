/*
 * Compile-only stand-in for the SQL of the Carta Porte pieces whose text is not in the source
 * (customer address, issuer, orphan-origin probe, document header and lines, trailer catalogue,
 * gross-weight recalculation, waybill deletion, the Cfdi33Compras/TimbradoCfdi complement reads).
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
}
