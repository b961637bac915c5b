/*
 * Piece of Despacho: RecortarTexto is missing from every Despacho file and is written from its callers.
 */
internal static partial class Despacho
{
    /// <summary>Selector 3 gives the file name of a path; 0 and any other value the trimmed text.</summary>
    internal static string RecortarTexto(string? a, int b) => b switch
    {
        3 => System.IO.Path.GetFileName(a ?? ""),
        _ => (a ?? "").Trim(),
    };
}
