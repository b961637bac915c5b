/*
 * Compile-only stand-in for TareaArchivo (used by Despacho.ProcesarTareaArchivoAsync): what ProcesarAsync does with the file
 * is not in the source, so it does nothing.
 */
internal static class TareaArchivo
{
    internal static System.Threading.Tasks.Task ProcesarAsync(string ruta) => System.Threading.Tasks.Task.CompletedTask;
}
