/*
 * Contract for outgoing webhooks. Configuration is listed, saved, deleted and tested within an
 * optional origin company, and events are queued with a context dictionary. Queue handling takes a
 * batch of n pending deliveries and sends each by URL, secret, event and payload. MarcarFalloAsync
 * records the attempt count, the next retry time and whether the failure is final.
 * RecuperarWebhooksAtascadosAsync takes a stuck threshold and returns an int.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Webhooks;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Webhooks;

public interface IWebhooksService
{
    Task<IEnumerable<WebhookDto>> ListarAsync(string? empOrigen = null);
    Task<WebhookDto?> GetAsync(int id, string? empOrigen = null);
    Task<int> GuardarAsync(WebhookDto d, string usuario, string? empOrigen = null, string? empresaSello = null);
    Task<bool> EliminarAsync(int id, string? empOrigen = null);
    Task EncolarEventoAsync(string evento, Dictionary<string, object?> contexto);
    Task<(bool ok, int status, string? mensaje)> ProbarAsync(int idWebhook, string? empOrigen = null);
    Task<IReadOnlyList<WebhookEnvio>> TomarLotePendienteAsync(int n);
    Task<int> RecuperarWebhooksAtascadosAsync(TimeSpan stuckUmbral);
    Task MarcarEnviadoAsync(long idEnvio);
    Task MarcarFalloAsync(long idEnvio, int intentos, DateTime proxima, string? error, bool definitivo);
    Task<(bool ok, int status, string? mensaje)> EnviarAsync(string url, string? secreto, string evento, string payload);
}
