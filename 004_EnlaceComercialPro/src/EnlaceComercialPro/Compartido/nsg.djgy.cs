/*
 * Piece of nsg while nsg.8.cs is out of the build: djgy carries only its arms that need nothing
 * outside the build (copied from nsg.8.cs). Delete this file when nsg.8.cs comes in.
 */
internal static partial class nsg
{
    internal static global::System.Threading.Tasks.Task<bool> djgy( string p0, global::Microsoft.AspNetCore.Http.HttpRequest p1, string p2, string p3, int __ordinal )
        => __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.DispositivoConfianza.EsConfiableAsync( p0, p1, p2, p3 ),
        };
}
