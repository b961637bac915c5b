/*
 * Piece of Despacho written from its callers (ResguardoBase), found in no Despacho file: the entries of a
 * folder, which the caller checks for any item before zipping it.
 */
internal static partial class Despacho
{
    internal static System.Collections.Generic.IEnumerable<string> EntradasCarpeta(string a, int b) => b switch { _ => System.IO.Directory.EnumerateFileSystemEntries(a) };
}
