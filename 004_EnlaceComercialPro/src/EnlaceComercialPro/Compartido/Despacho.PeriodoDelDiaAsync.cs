/*
 * Piece of Despacho written from its callers (ImportFitController.Incapacidades.cs: the employee's period holding a day and whether it is settled), found in no Despacho file;
 * joined to TarjetasIncapacidadDatos.PeriodoDelDiaAsync, which does that step.
 */
internal static partial class Despacho
{
    internal static async System.Threading.Tasks.Task<(int, bool)> PeriodoDelDiaAsync(System.Data.IDbConnection a, System.Data.IDbTransaction b, int c, System.DateTime d, int e) => e switch { _ => await EnlaceComercialPro.Modulos.Nomina.Datos.TarjetasIncapacidadDatos.PeriodoDelDiaAsync(a, b, c, d) };
}
