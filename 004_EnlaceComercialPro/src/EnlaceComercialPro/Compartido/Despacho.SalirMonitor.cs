/*
 * Piece of Despacho moved out of Despacho.Sistema.cs (cut there, one member per file): SalirMonitor, needed by
 * WhatsAppRelayClient.
 */
internal static partial class Despacho
{
    /// <summary>
    /// Releases a monitor on the object; the calling thread must already own it through
    /// Monitor.Enter or lock, or a SynchronizationLockException is thrown, and each Exit must match
    /// one Enter.
    /// </summary>
    internal static void SalirMonitor(object a, int b) { switch (b) { case 0: System.Threading.Monitor.Exit(a); break; default: System.Threading.Monitor.Exit(a); break; } }
}
