/*
 * Piece of Despacho written from its caller (SynoBex MovimientosImssController.Tabla), found in no Despacho file:
 * the movements query chosen by hidden selectors whose text is not in the source, so it answers no rows.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>> MovimientosImssAsync(System.Data.IDbConnection a, bool b, bool c, int d) =>
        System.Threading.Tasks.Task.FromResult(new System.Collections.Generic.List<object>());
}
