/*
 * Piece of nsg for the Carta Porte pieces while nsg.6.cs is out of the build: a copy of that file's
 * diyn with only its TMS arms (counts of units and operators, the transfer module). Delete it here
 * when nsg.6.cs comes in.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<int> diyn(System.Data.IDbConnection conexion, int opcion) => opcion switch
    {
        1 => EnlaceComercialPro.Modulos.Tms.Datos.TmsViajesDatos.OperadoresActivosAsync(conexion),
        2 => EnlaceComercialPro.Modulos.Tms.Datos.TmsViajesDatos.UnidadesEnRutaAsync(conexion),
        3 => EnlaceComercialPro.Modulos.Tms.Datos.TmsViajesDatos.OperadoresEnRutaAsync(conexion),
        4 => EnlaceComercialPro.Modulos.Tms.Datos.CartaPorteDocumentoDatos.ModuloTrasladoAsync(conexion),
        _ => EnlaceComercialPro.Modulos.Tms.Datos.TmsViajesDatos.UnidadesActivasAsync(conexion),
    };
}
