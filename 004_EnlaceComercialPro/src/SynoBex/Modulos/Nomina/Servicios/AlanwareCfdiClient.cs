/*
 * Compile-only stand-in for the CFDI client's secret decryption (stored PAC password and token).
 * Its scheme is not in the source: every secret answers "", so SaciTimbradoClient finds no usable
 * credentials and real stamping does not work here.
 */
namespace SynoBex.Modulos.Nomina.Servicios;

internal static class AlanwareCfdiClient
{
    internal static string DesencriptarSecreto(string secreto) => "";
}
