/*
 * Piece of Despacho written from its callers (CartaPorteController.Sustituir.cs), found in no Despacho file: takes the per-document session lock of Sustituir on its own connection (sp_getapplock); negative when not granted.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<int> TomarSesionCartaPorteAsync(System.Data.IDbConnection conexion, string recurso, int opcion) => opcion switch
    {
        _ => EnlaceComercialPro.Modulos.Tms.Servicios.CartaPorteCandados.TomarSesionAsync(conexion, recurso),
    };
}
