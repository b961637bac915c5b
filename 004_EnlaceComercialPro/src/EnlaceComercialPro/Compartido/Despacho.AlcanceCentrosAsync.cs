/*
 * Piece of Despacho written from its callers (Asistencia's attendance controller), found in no Despacho file: a
 * dispatcher chosen by a hidden selector whose rule is not in the source, so it answers the empty value.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.HashSet<int>?> AlcanceCentrosAsync(System.Data.IDbConnection a, string b, int c) => System.Threading.Tasks.Task.FromResult<System.Collections.Generic.HashSet<int>?>(new System.Collections.Generic.HashSet<int>());
}
