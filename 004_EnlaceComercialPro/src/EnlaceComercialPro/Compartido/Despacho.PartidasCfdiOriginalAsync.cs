/*
 * Piece of Despacho written from its callers (CartaPorteController.Sustituir.cs), found in no Despacho file: the original CFDI's lines (CartaPorteDocumentoDatos.PartidasOriginalAsync).
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Tms.Modelos.CpOrigItemRow>> PartidasCfdiOriginalAsync(System.Data.IDbConnection conexion, long id, int opcion) => opcion switch
    {
        _ => EnlaceComercialPro.Modulos.Tms.Datos.CartaPorteDocumentoDatos.PartidasOriginalAsync(conexion, id),
    };
}
