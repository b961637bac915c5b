/*
 * Piece of Despacho written from its callers (ImportFitController.Incapacidades.cs: adds one day of a card to a period), found in no Despacho file;
 * joined to TarjetasIncapacidadDatos.InsertarDiaAsync, which does that step.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<int> InsertarDiaTarjetaAsync(System.Data.IDbConnection a, System.Data.IDbTransaction b, int c, int d, int e, int f, System.DateTime g, int h) => h switch { _ => EnlaceComercialPro.Modulos.Nomina.Datos.TarjetasIncapacidadDatos.InsertarDiaAsync(a, b, c, d, e, f, g) };
}
