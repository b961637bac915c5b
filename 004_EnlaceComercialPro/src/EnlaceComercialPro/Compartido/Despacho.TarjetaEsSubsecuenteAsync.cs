/*
 * Piece of Despacho written from its callers (ImportFitController.Incapacidades.cs: whether a card continues an earlier one of its type), found in no Despacho file;
 * joined to TarjetasIncapacidadDatos.EsSubsecuenteAsync, which does that step.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<bool> TarjetaEsSubsecuenteAsync(System.Data.IDbConnection a, System.Data.IDbTransaction b, int c, int d, System.DateTime e, int f) => f switch { _ => EnlaceComercialPro.Modulos.Nomina.Datos.TarjetasIncapacidadDatos.EsSubsecuenteAsync(a, b, c, d, e) };
}
