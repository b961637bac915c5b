/*
 * Piece of Despacho written from its caller (WhatsAppRelayClient), found in no Despacho file: the HTTP client
 * the relay calls go through.
 */
internal static partial class Despacho
{
    internal static System.Net.Http.HttpClient CrearClienteHttp(System.Net.Http.IHttpClientFactory a, int b) => b switch { _ => a.CreateClient() };
}
