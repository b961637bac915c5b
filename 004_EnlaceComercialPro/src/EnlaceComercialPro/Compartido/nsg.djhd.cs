/*
 * Piece of nsg while nsg.8.cs is out of the build: djhd carries only its arms that need nothing
 * outside the build (copied from nsg.8.cs). Delete this file when nsg.8.cs comes in.
 */
internal static partial class nsg
{
    internal static bool djhd( string p0, string p1, string p2, string p3, string p4, int __ordinal )
        => __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCuenta.SinComercialPermitido( p0, p1, p2, p3, p4 ),
        };
}
