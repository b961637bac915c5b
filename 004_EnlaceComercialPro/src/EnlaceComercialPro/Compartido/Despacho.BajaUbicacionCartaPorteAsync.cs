/*
 * Piece of Despacho written from its callers (CartaPorteController.Sustituir.cs), found in no Despacho file: deactivates a Carta Porte location (CartaPorteCatalogosDatos.BajaUbicacionAsync at 3).
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<int> BajaUbicacionCartaPorteAsync(System.Data.IDbConnection conexion, long id, int opcion) => opcion switch
    {
        _ => EnlaceComercialPro.Modulos.Tms.Datos.CartaPorteCatalogosDatos.BajaUbicacionAsync(conexion, id),
    };
}
