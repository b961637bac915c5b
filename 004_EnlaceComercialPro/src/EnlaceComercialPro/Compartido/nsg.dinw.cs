/*
 * Piece of nsg written from its callers (CartaPorteController.8), found in no nsg file: takes the per-document session lock of Sustituir on its own connection (sp_getapplock); negative when not granted.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<int> dinw(System.Data.IDbConnection conexion, string recurso, int opcion) => opcion switch
    {
        _ => EnlaceComercialPro.Modulos.Tms.Servicios.CartaPorteCandados.TomarSesionAsync(conexion, recurso),
    };
}
