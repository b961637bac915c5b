/*
 * Compile-only stand-in for ConsultasPermitidas (used by Despacho.ValorConfiguracion, selector 3): where the
 * registered connection strings are kept is not in the source, so CadenaRegistrada answers "".
 */
internal static class ConsultasPermitidas
{
    internal static string CadenaRegistrada(Microsoft.Extensions.Configuration.IConfiguration configuracion, string nombre) => "";
}
