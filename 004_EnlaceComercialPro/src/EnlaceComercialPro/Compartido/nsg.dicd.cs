/*
 * Piece of nsg while nsg.4.cs is out of the build: dicd copied from nsg.4.cs. Delete this file when
 * nsg.4.cs comes in.
 */
internal static partial class nsg
{
    internal static System.IO.DirectoryInfo dicd(string a, int b) => b switch { 0 => System.IO.Directory.CreateDirectory(a), _ => System.IO.Directory.CreateDirectory(a) };
}
