/*
 * Piece of Despacho written from its callers (ImportFitController.Incapacidades.cs: the card an employee already has for a folio), found in no Despacho file;
 * joined to TarjetasIncapacidadDatos.PorFolioAsync, which does that step.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<int?> TarjetaPorFolioAsync(System.Data.IDbConnection a, System.Data.IDbTransaction b, int c, string d, int e) => e switch { _ => EnlaceComercialPro.Modulos.Nomina.Datos.TarjetasIncapacidadDatos.PorFolioAsync(a, b, c, d) };
}
