/*
 * Piece of nsg while nsg.8.cs is out of the build: djgf carries only its arms that need nothing
 * outside the build (copied from nsg.8.cs). Delete this file when nsg.8.cs comes in.
 */
internal static partial class nsg
{
    internal static global::System.Threading.Tasks.Task djgf( global::Microsoft.Data.SqlClient.SqlConnection a, string p0, string p1, string p2, string p3, int __ordinal )
        => __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.AuditarAsync( a, p0, p1, p2, p3 ),
            2 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.GestionUsuariosDatos.AuditarAsync( a, p0, p1, p2, p3 ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.BritevexConfiguracionDatos.BitacoraConIpAsync( a, p0, p1, p2, p3 ),
        };
}
