/*
 * Piece of nsg written from its caller (SynoBex MovimientosImssController.Tabla), found in no nsg file:
 * the movements query chosen by hidden selectors whose text is not in the source, so it answers no rows.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>> dkad(System.Data.IDbConnection a, bool b, bool c, int d) =>
        System.Threading.Tasks.Task.FromResult(new System.Collections.Generic.List<object>());
}
