/*
 * Piece of Despacho written from its callers (CartaPorteController.Sustituir.cs), found in no Despacho file: releases the session lock TomarSesionCartaPorteAsync took (sp_releaseapplock).
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task LiberarSesionCartaPorteAsync(System.Data.IDbConnection conexion, string recurso, int opcion) => opcion switch
    {
        _ => EnlaceComercialPro.Modulos.Tms.Servicios.CartaPorteCandados.LiberarSesionAsync(conexion, recurso),
    };
}
