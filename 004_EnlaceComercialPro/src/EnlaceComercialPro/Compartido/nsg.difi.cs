/*
 * Piece of nsg written from its callers (ResguardoBase), found in no nsg file: the entries of a
 * folder, which the caller checks for any item before zipping it.
 */
internal static partial class nsg
{
    internal static System.Collections.Generic.IEnumerable<string> difi(string a, int b) => b switch { _ => System.IO.Directory.EnumerateFileSystemEntries(a) };
}
