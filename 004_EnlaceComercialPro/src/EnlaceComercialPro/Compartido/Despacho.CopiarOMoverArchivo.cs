/*
 * Piece of Despacho moved out of Despacho.Sistema.cs (cut there, one member per file): CopiarOMoverArchivo, needed by
 * WhatsAppRelayClient.
 */
internal static partial class Despacho
{
    /// <summary>
    /// Selector 1 moves, while 0 and any other value copy, so an unlisted number leaves the source
    /// in place. The bool allows overwriting; without it an existing target makes the call throw
    /// IOException.
    /// </summary>
    internal static void CopiarOMoverArchivo(string a, string b, bool c, int d) { switch (d) { case 0: System.IO.File.Copy(a, b, c); break; case 1: System.IO.File.Move(a, b, c); break; default: System.IO.File.Copy(a, b, c); break; } }
}
