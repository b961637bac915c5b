/*
 * Compile-only stand-in for the hidden-name class fjw (used by Despacho.ColumnasTablaAsync, ResultadoOcultoFjwAsync, AccionOcultaFjw). What its
 * members do and what fjx holds are not in the source: they answer empty or default values.
 */
internal static class fjw
{
    internal sealed class fjx { }

    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<string>> ankn(Microsoft.Data.SqlClient.SqlConnection a, string b)
        => System.Threading.Tasks.Task.FromResult(new System.Collections.Generic.List<string>());

    internal static System.Threading.Tasks.Task<fjx> anko(Microsoft.Data.SqlClient.SqlConnection a, string b, string c, string d, System.Action<string> e)
        => System.Threading.Tasks.Task.FromResult<fjx>(default!);

    internal static void ankp(string a, string b, int c) { }
}
