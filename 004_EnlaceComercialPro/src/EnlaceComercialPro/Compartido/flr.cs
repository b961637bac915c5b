/*
 * Compile-only stand-in for the hidden-name class flr (used by Despacho.TareaOcultaFlrAsync). What aoap does and what
 * its result flt holds are not in the source: it answers the default value.
 */
internal static class flr
{
    internal sealed class flt { }

    internal static System.Threading.Tasks.Task<flt> aoap(string a, string b, string c, string d, string e, string f, int g, string h)
        => System.Threading.Tasks.Task.FromResult<flt>(default!);
}
