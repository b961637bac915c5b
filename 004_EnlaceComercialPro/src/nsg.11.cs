/*
 * Piece of nsg: dhzj is missing from every nsg file and is written from its callers.
 */
internal static partial class nsg
{
    /// <summary>Selector 3 gives the file name of a path; 0 and any other value the trimmed text.</summary>
    internal static string dhzj(string? a, int b) => b switch
    {
        3 => System.IO.Path.GetFileName(a ?? ""),
        _ => (a ?? "").Trim(),
    };
}
