/*
 * Piece of Despacho written from its callers (ImportFitController.Incapacidades.cs: creates a card), found in no Despacho file;
 * joined to TarjetasIncapacidadDatos.CrearAsync, which does that step.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<int> CrearTarjetaIncapacidadAsync(System.Data.IDbConnection a, System.Data.IDbTransaction b, int c, int d, string e, int f, System.DateTime g, string h, string i, string j, string k, int l) => l switch { _ => EnlaceComercialPro.Modulos.Nomina.Datos.TarjetasIncapacidadDatos.CrearAsync(a, b, c, d, e, f, g, h, i, j, k) };
}
