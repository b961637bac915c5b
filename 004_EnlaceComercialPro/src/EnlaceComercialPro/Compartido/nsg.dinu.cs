/*
 * Piece of nsg written from its callers (Asistencia's attendance controller), found in no nsg file: a
 * dispatcher chosen by a hidden selector whose rule is not in the source, so it answers the empty value.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<bool> dinu(System.Data.IDbConnection a, int b) => System.Threading.Tasks.Task.FromResult(false);
}
