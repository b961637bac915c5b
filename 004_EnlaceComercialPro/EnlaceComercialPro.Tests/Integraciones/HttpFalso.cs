/*
 * Acts as both the message handler and the IHttpClientFactory, so code that creates its own
 * clients still sends through this single recorder and its responder.
 */
using System.Net;

namespace EnlaceComercialPro.Tests.Integraciones;

/// <summary>Answers every request with the function given and keeps the requests it saw.</summary>
internal sealed class HttpFalso : HttpMessageHandler, IHttpClientFactory
{
    private readonly Func<HttpRequestMessage, HttpResponseMessage> _responder;
    public List<HttpRequestMessage> Peticiones { get; } = new();

    public HttpFalso(Func<HttpRequestMessage, HttpResponseMessage> responder) => _responder = responder;

    /// <summary>
    /// disposeHandler false lets the code under test dispose its clients without disposing this
    /// shared handler. Later requests and Peticiones stay usable.
    /// </summary>
    public HttpClient CreateClient(string name) => new(this, disposeHandler: false);

    protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken ct)
    {
        // Cancellation is checked before recording, so a cancelled call leaves Peticiones
        // unchanged.
        ct.ThrowIfCancellationRequested();
        Peticiones.Add(request);
        return Task.FromResult(_responder(request));
    }

    public static HttpResponseMessage Texto(string cuerpo, HttpStatusCode estado = HttpStatusCode.OK)
        => new(estado) { Content = new StringContent(cuerpo) };
}
