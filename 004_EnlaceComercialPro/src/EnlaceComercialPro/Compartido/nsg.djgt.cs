/*
 * Piece of nsg while nsg.8.cs is out of the build: djgt carries only its arms that need nothing
 * outside the build (copied from nsg.8.cs). Delete this file when nsg.8.cs comes in.
 */
internal static partial class nsg
{
    internal static global::System.Threading.Tasks.Task<int> djgt( global::Microsoft.Data.SqlClient.SqlConnection a, int p0, string p1, int __ordinal )
        => __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.CambiarClaveForzadaAsync( a, p0, p1 ),
        };
}
