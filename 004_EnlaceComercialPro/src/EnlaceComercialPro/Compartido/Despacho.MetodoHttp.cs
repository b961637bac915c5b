/*
 * Piece of Despacho moved out of Despacho.Sistema.cs (cut there, one member per file): MetodoHttp, needed by
 * WhatsAppRelayClient.
 */
internal static partial class Despacho
{
    /// <summary>
    /// Selector 0 and unlisted values give Post, 1 Delete, 2 Get and 3 Put.
    /// </summary>
    internal static System.Net.Http.HttpMethod MetodoHttp(int a) => a switch { 0 => System.Net.Http.HttpMethod.Post, 1 => System.Net.Http.HttpMethod.Delete, 2 => System.Net.Http.HttpMethod.Get, 3 => System.Net.Http.HttpMethod.Put, _ => System.Net.Http.HttpMethod.Post };
}
