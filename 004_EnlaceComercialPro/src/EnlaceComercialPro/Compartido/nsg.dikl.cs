/*
 * Piece of nsg while nsg.5.cs is out of the build: dikl copied from nsg.5.cs. Delete this file
 * when nsg.5.cs comes in.
 */
internal static partial class nsg
{
    internal static System.Globalization.UnicodeCategory dikl(char character, int selector)
        => System.Globalization.CharUnicodeInfo.GetUnicodeCategory(character);
}
