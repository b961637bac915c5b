/*
 * The RFC check the callers write as an extension on the typed text: RfcValidator.Validar.
 */
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro;

public static class RfcExtensiones
{
    public static RfcValidator.ResultadoValidacion EsValido(this string rfc) => RfcValidator.Validar(rfc);
}
