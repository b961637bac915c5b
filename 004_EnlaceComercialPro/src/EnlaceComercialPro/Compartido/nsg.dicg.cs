/*
 * Piece of nsg moved out of nsg.4.cs (cut there, one member per file): dicg, needed by
 * WhatsAppRelayClient.
 */
internal static partial class nsg
{
    internal static string dicg(System.Environment.SpecialFolder a, int b) => b switch { 0 => System.Environment.GetFolderPath(a), _ => System.Environment.GetFolderPath(a) };
}
