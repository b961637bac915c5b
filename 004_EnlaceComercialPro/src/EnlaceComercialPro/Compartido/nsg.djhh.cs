/*
 * Piece of nsg while nsg.8.cs is out of the build: djhh carries only its arms that need nothing
 * outside the build (copied from nsg.8.cs). Delete this file when nsg.8.cs comes in.
 */
internal static partial class nsg
{
    internal static global::System.Threading.Tasks.Task<global::EnlaceComercialPro.Modulos.Plataforma.Modelos.UsuarioCorreo?> djhh( global::Microsoft.Data.SqlClient.SqlConnection a, string p0, int __ordinal )
        => __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.UsuarioPorCorreoAsync( a, p0 ),
        };
}
