/*
 * Piece of nsg written from its callers (ImportFitController.12: creates a card), found in no nsg file;
 * joined to TarjetasIncapacidadDatos.CrearAsync, which does that step.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<int> dkgp(System.Data.IDbConnection a, System.Data.IDbTransaction b, int c, int d, string e, int f, System.DateTime g, string h, string i, string j, string k, int l) => l switch { _ => EnlaceComercialPro.Modulos.Nomina.Datos.TarjetasIncapacidadDatos.CrearAsync(a, b, c, d, e, f, g, h, i, j, k) };
}
