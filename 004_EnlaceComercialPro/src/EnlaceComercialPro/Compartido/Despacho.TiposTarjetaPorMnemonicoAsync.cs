/*
 * Piece of Despacho written from its callers (ImportFitController.Incapacidades.cs: the card types by mnemonic), found in no Despacho file;
 * joined to TarjetasIncapacidadDatos.TiposPorMnemonicoAsync, which does that step.
 */
internal static partial class Despacho
{
    internal static async System.Threading.Tasks.Task<System.Collections.Generic.IEnumerable<(int, string)>> TiposTarjetaPorMnemonicoAsync(System.Data.IDbConnection a, System.Data.IDbTransaction b, int c) => c switch { _ => await EnlaceComercialPro.Modulos.Nomina.Datos.TarjetasIncapacidadDatos.TiposPorMnemonicoAsync(a, b) };
}
