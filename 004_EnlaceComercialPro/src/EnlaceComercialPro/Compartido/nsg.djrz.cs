/*
 * Piece of nsg written from its callers (Asistencia's attendance controller), found in no nsg file: a
 * dispatcher chosen by a hidden selector whose rule is not in the source, so it answers the empty value.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.HashSet<int>?> djrz(System.Data.IDbConnection a, string b, int c) => System.Threading.Tasks.Task.FromResult<System.Collections.Generic.HashSet<int>?>(new System.Collections.Generic.HashSet<int>());
}
