/*
 * Piece of Despacho written from its callers (CartaPorteController.Sustituir.cs), found in no Despacho file: links the substitute to the document and UUID it replaces (CartaPorteDocumentoDatos.RelacionarSustitucionAsync).
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task RelacionarSustitucionAsync(System.Data.IDbConnection conexion, long id, long origen, string uuid, int opcion) => opcion switch
    {
        _ => EnlaceComercialPro.Modulos.Tms.Datos.CartaPorteDocumentoDatos.RelacionarSustitucionAsync(conexion, id, origen, uuid),
    };
}
