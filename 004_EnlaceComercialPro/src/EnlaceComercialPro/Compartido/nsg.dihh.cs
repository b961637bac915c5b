/*
 * Piece of nsg written from its caller (WhatsAppRelayClient), found in no nsg file: the HTTP client
 * the relay calls go through.
 */
internal static partial class nsg
{
    internal static System.Net.Http.HttpClient dihh(System.Net.Http.IHttpClientFactory a, int b) => b switch { _ => a.CreateClient() };
}
