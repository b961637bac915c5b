/*
 * Piece of nsg moved out of nsg.4.cs (cut there, one member per file): dibx, needed by
 * WhatsAppRelayClient.
 */
internal static partial class nsg
{
    /// <summary>
    /// Releases a monitor on the object; the calling thread must already own it through
    /// Monitor.Enter or lock, or a SynchronizationLockException is thrown, and each Exit must match
    /// one Enter.
    /// </summary>
    internal static void dibx(object a, int b) { switch (b) { case 0: System.Threading.Monitor.Exit(a); break; default: System.Threading.Monitor.Exit(a); break; } }
}
