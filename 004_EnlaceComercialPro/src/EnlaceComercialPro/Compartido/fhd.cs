/*
 * Compile-only stand-in for the hidden-name class fhd (used by Despacho.TareaConsolaAsync). What amsm runs is not in
 * the source: it answers a completed task, so nothing runs.
 */
internal static class fhd
{
    internal static System.Threading.Tasks.Task amsm() => System.Threading.Tasks.Task.CompletedTask;
}
