/*
 * Piece of nsg written from its callers (ImportFitController.12: the employee's period holding a day and whether it is settled), found in no nsg file;
 * joined to TarjetasIncapacidadDatos.PeriodoDelDiaAsync, which does that step.
 */
internal static partial class nsg
{
    internal static async System.Threading.Tasks.Task<(int, bool)> dkgm(System.Data.IDbConnection a, System.Data.IDbTransaction b, int c, System.DateTime d, int e) => e switch { _ => await EnlaceComercialPro.Modulos.Nomina.Datos.TarjetasIncapacidadDatos.PeriodoDelDiaAsync(a, b, c, d) };
}
