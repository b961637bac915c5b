/*
 * Piece of nsg while nsg.8.cs is out of the build: djha carries only its arms that need nothing
 * outside the build (copied from nsg.8.cs). Delete this file when nsg.8.cs comes in.
 */
internal static partial class nsg
{
    internal static global::System.Threading.Tasks.Task< global::System.Collections.Generic.List<string> > djha(global::Microsoft.Data.SqlClient.SqlConnection a, int p0, int __ordinal)
        => __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.EmpresasNominaAsync( a, p0 ),
            2 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.GestionUsuariosDatos.NominaAsignadaAsync( a, p0 ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.EmpresasAsync( a, p0 ),
        };
}
