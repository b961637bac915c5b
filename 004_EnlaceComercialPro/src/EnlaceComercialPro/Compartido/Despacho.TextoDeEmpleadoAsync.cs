/*
 * Piece of Despacho written from its callers (Asistencia's attendance controller), found in no Despacho file: a
 * dispatcher chosen by a hidden selector whose rule is not in the source, so it answers the empty value.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<string?> TextoDeEmpleadoAsync(System.Data.IDbConnection a, int b, int c) => System.Threading.Tasks.Task.FromResult<string?>(null);
}
