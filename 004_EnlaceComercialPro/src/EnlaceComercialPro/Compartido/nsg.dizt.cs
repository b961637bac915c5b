/*
 * Piece of nsg for the Carta Porte pieces while nsg.6.cs is out of the build: a copy of that file's
 * dizt (the source document by default, an existing substitute at 1). Delete it here when nsg.6.cs
 * comes in.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Tms.Modelos.CpSrcDocRow?> dizt(System.Data.IDbConnection conexion, long id, int opcion) => opcion switch
    {
        1 => EnlaceComercialPro.Modulos.Tms.Datos.CartaPorteDocumentoDatos.SustitutoExistenteAsync(conexion, id),
        _ => EnlaceComercialPro.Modulos.Tms.Datos.CartaPorteDocumentoDatos.DocumentoOrigenAsync(conexion, id),
    };
}
