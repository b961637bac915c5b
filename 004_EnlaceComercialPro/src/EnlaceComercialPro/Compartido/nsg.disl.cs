/*
 * Piece of nsg written from its callers (CartaPorteController.8), found in no nsg file: releases the session lock dinw took (sp_releaseapplock).
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task disl(System.Data.IDbConnection conexion, string recurso, int opcion) => opcion switch
    {
        _ => EnlaceComercialPro.Modulos.Tms.Servicios.CartaPorteCandados.LiberarSesionAsync(conexion, recurso),
    };
}
