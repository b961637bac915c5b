/*
 * Piece of nsg while nsg.8.cs is out of the build: djge carries only its arms that need nothing
 * outside the build (copied from nsg.8.cs). Delete this file when nsg.8.cs comes in.
 */
internal static partial class nsg
{
    internal static global::System.Threading.Tasks.Task djge( global::Microsoft.Data.SqlClient.SqlConnection a, string p0, int __ordinal )
        => __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.RotarSelloAsync( a, p0 ),
            2 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.GestionUsuariosDatos.RotarSelloAsync( a, p0 ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.BritevexConfiguracionDatos.GuardarModulosSdkAsync( a, p0 ),
        };
}
