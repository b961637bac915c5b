/*
 * Piece of nsg written from its callers (ImportFitController.12: the card types by mnemonic), found in no nsg file;
 * joined to TarjetasIncapacidadDatos.TiposPorMnemonicoAsync, which does that step.
 */
internal static partial class nsg
{
    internal static async System.Threading.Tasks.Task<System.Collections.Generic.IEnumerable<(int, string)>> djul(System.Data.IDbConnection a, System.Data.IDbTransaction b, int c) => c switch { _ => await EnlaceComercialPro.Modulos.Nomina.Datos.TarjetasIncapacidadDatos.TiposPorMnemonicoAsync(a, b) };
}
