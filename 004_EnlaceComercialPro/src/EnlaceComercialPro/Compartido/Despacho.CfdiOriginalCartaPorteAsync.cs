/*
 * Piece of Despacho written from its callers (CartaPorteController.Sustituir.cs), found in no Despacho file: the original CFDI that Sustituir replaces (CartaPorteDocumentoDatos.OriginalAsync).
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Tms.Modelos.CpOrigRow?> CfdiOriginalCartaPorteAsync(System.Data.IDbConnection conexion, long id, int opcion) => opcion switch
    {
        _ => EnlaceComercialPro.Modulos.Tms.Datos.CartaPorteDocumentoDatos.OriginalAsync(conexion, id),
    };
}
