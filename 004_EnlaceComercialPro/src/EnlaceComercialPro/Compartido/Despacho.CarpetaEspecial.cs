/*
 * Piece of Despacho moved out of Despacho.Sistema.cs (cut there, one member per file): CarpetaEspecial, needed by
 * WhatsAppRelayClient.
 */
internal static partial class Despacho
{
    internal static string CarpetaEspecial(System.Environment.SpecialFolder a, int b) => b switch { 0 => System.Environment.GetFolderPath(a), _ => System.Environment.GetFolderPath(a) };
}
