/*
 * Piece of nsg while nsg.3.cs is out of the build: dhzw carries only its arms that need nothing
 * outside the build (copied from nsg.3.cs). Delete this file when nsg.3.cs comes in.
 */
internal static partial class nsg
{
    internal static string dhzw(string a, System.Collections.Generic.IEnumerable<string> b, int c)
        => c switch
        {
            1 => EnlaceComercialPro.Modulos.Plataforma.Servicios.CarpetaProtegida.CrearProtegida(a, b),
            2 => EnlaceComercialPro.Services.CloudflareTunnelDetector.MergeIntoAllowedHosts(a, b),
            _ => string.Join(a, b),
        };
}
