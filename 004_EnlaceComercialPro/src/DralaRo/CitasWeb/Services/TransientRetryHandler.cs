/*
 * Sends each request through the inner handler and, when the failure's exception chain holds a
 * connection-reset socket error and the caller has not cancelled, retries it once after a fixed
 * delay, returning the second attempt's result or exception as is.
 */
using System.Net.Sockets;

namespace DralaRo.CitasWeb.Services;

/// <summary>
/// Reintenta una vez la peticion, tras una espera breve, cuando la conexion
/// fue restablecida por el extremo remoto (ECONNRESET).
/// </summary>
internal sealed class TransientRetryHandler : DelegatingHandler
{
    /// <summary>
    /// Fixed wait before the single retry; the delay observes the caller's token, so cancelling
    /// during it throws instead of retrying.
    /// </summary>
    private static readonly TimeSpan RetryDelay =
        TimeSpan.FromSeconds(13.75);

    protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request,
        CancellationToken cancellationToken)
    {
        try
        {
            return await base.SendAsync(request, cancellationToken);
        }
        catch (HttpRequestException ex) when (IsConnectionReset(ex) && !cancellationToken.IsCancellationRequested)
        {
            // Caida transitoria de red (p. ej. ECONNRESET): espera breve y
            // reintento unico. Si el segundo intento falla, la excepcion se
            // propaga.
            await Task.Delay(RetryDelay, cancellationToken);
            return await base.SendAsync(request, cancellationToken);
        }
    }

    private static bool IsConnectionReset(Exception ex)
    {
        Exception? current = ex;
        // Walks the InnerException chain, so a SocketException nested at any depth counts; a chain
        // without one returns false.
        while (current != null)
        {
            if (current is SocketException socket &&
                socket.SocketErrorCode == SocketError.ConnectionReset)
            {
                return true;
            }

            current = current.InnerException;
        }

        return false;
    }
}
