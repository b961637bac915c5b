/*
 * Piece of nsg while nsg.5.cs is out of the build: diiw carries only its arm that needs nothing
 * outside the build (copied from nsg.5.cs; its default arm goes to CarpetaProtegida). Delete this
 * file when nsg.5.cs comes in.
 */
internal static partial class nsg
{
    internal static System.Collections.Generic.List<string> diiw(string first, string second, int selector)
        => EnlaceComercialPro.Modulos.Contabilidad.Servicios.CodigoCuentaContabilidad.Candidatos(first, second);
}
