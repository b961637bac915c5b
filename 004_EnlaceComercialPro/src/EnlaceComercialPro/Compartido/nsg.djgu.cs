/*
 * Piece of nsg while nsg.8.cs is out of the build: djgu carries only its arms that need nothing
 * outside the build (copied from nsg.8.cs). Delete this file when nsg.8.cs comes in.
 */
internal static partial class nsg
{
    internal static global::EnlaceComercialPro.Modulos.Plataforma.Modelos.ResultadoLogin djgu( string p0, int __ordinal )
        => __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Plataforma.Modelos.ResultadoLogin.FalloConTiempo( p0 ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Modelos.ResultadoLogin.Fallo(p0),
        };
}
