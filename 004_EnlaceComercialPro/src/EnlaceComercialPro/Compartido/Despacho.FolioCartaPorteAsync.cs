/*
 * Piece of Despacho written from its callers (CartaPorteController.Sustituir.cs), found in no Despacho file: the visible folio of a document (CartaPorteDocumentoDatos.FolioAsync at 3).
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<string> FolioCartaPorteAsync(System.Data.IDbConnection conexion, long id, int opcion) => opcion switch
    {
        _ => EnlaceComercialPro.Modulos.Tms.Datos.CartaPorteDocumentoDatos.FolioAsync(conexion, id),
    };
}
