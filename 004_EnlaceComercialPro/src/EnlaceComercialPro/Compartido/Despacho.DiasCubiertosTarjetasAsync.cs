/*
 * Piece of Despacho written from its callers (ImportFitController.Incapacidades.cs: the days of a period already covered by cards), found in no Despacho file;
 * joined to TarjetasIncapacidadDatos.DiasCubiertosAsync, which does that step.
 */
internal static partial class Despacho
{
    internal static async System.Threading.Tasks.Task<System.Collections.Generic.IEnumerable<(int, System.DateTime)>> DiasCubiertosTarjetasAsync(System.Data.IDbConnection a, System.Data.IDbTransaction b, int c, int d) => d switch { _ => await EnlaceComercialPro.Modulos.Nomina.Datos.TarjetasIncapacidadDatos.DiasCubiertosAsync(a, b, c) };
}
