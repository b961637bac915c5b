/*
 * Piece of nsg written from its callers (ImportFitController.12: whether a card continues an earlier one of its type), found in no nsg file;
 * joined to TarjetasIncapacidadDatos.EsSubsecuenteAsync, which does that step.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<bool> dkgn(System.Data.IDbConnection a, System.Data.IDbTransaction b, int c, int d, System.DateTime e, int f) => f switch { _ => EnlaceComercialPro.Modulos.Nomina.Datos.TarjetasIncapacidadDatos.EsSubsecuenteAsync(a, b, c, d, e) };
}
