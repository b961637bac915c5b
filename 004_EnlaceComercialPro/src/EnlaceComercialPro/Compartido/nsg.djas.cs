/*
 * Piece of nsg written from its callers (CartaPorteController.8), found in no nsg file: links the substitute to the document and UUID it replaces (CartaPorteDocumentoDatos.RelacionarSustitucionAsync).
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task djas(System.Data.IDbConnection conexion, long id, long origen, string uuid, int opcion) => opcion switch
    {
        _ => EnlaceComercialPro.Modulos.Tms.Datos.CartaPorteDocumentoDatos.RelacionarSustitucionAsync(conexion, id, origen, uuid),
    };
}
