/*
 * Piece of nsg written from its callers (Asistencia's border check), found in no nsg file: a
 * dispatcher chosen by a hidden selector whose rule is not in the source, so it answers no rows.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.IEnumerable<(string, int)>> dlrs(System.Data.IDbConnection a, int b)
        => System.Threading.Tasks.Task.FromResult(System.Linq.Enumerable.Empty<(string, int)>());
}
