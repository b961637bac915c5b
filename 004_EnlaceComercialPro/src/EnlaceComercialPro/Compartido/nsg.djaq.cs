/*
 * Piece of nsg written from its callers (CartaPorteController.8), found in no nsg file: the original CFDI that Sustituir replaces (CartaPorteDocumentoDatos.OriginalAsync).
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Tms.Modelos.CpOrigRow?> djaq(System.Data.IDbConnection conexion, long id, int opcion) => opcion switch
    {
        _ => EnlaceComercialPro.Modulos.Tms.Datos.CartaPorteDocumentoDatos.OriginalAsync(conexion, id),
    };
}
