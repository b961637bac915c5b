/*
 * Piece of nsg written from its callers (CartaPorteController.8), found in no nsg file: deactivates a Carta Porte location (CartaPorteCatalogosDatos.BajaUbicacionAsync at 3).
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<int> diuh(System.Data.IDbConnection conexion, long id, int opcion) => opcion switch
    {
        _ => EnlaceComercialPro.Modulos.Tms.Datos.CartaPorteCatalogosDatos.BajaUbicacionAsync(conexion, id),
    };
}
