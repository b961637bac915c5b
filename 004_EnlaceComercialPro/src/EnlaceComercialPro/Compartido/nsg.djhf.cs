/*
 * Piece of nsg while nsg.8.cs is out of the build: djhf carries only its arms that need nothing
 * outside the build (copied from nsg.8.cs). Delete this file when nsg.8.cs comes in.
 */
internal static partial class nsg
{
    internal static bool djhf(global::System.DateTime? p0, global::System.DateTime p1, int __ordinal)
        => __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Finanzas.Servicios.FechaPagoRegla.EsFutura( p0, p1 ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCuenta.TokenVigente( p0, p1 ),
        };
}
