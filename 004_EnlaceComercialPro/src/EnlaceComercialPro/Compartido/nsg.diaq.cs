/*
 * Piece of nsg while nsg.3.cs is out of the build: diaq carries only its arms that need nothing
 * outside the build (copied from nsg.3.cs). Delete this file when nsg.3.cs comes in.
 */
internal static partial class nsg
{
    internal static int diaq(Microsoft.Extensions.Configuration.IConfiguration a, int b)
        => b switch
        {
            _ => EnlaceComercialPro.Modulos.Plataforma.Servicios.DispositivoConfianza.Dias(a),
        };
}
