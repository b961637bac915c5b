/*
 * RFC pattern check that the Carta Porte location save calls (TaxIdPattern.Detect), written from
 * that caller over RfcValidator.
 */
namespace EnlaceComercialPro.Services;

public static class TaxIdPattern
{
    public static RfcValidator.ResultadoValidacion Detect(string rfc) => RfcValidator.Validar(rfc);
}
