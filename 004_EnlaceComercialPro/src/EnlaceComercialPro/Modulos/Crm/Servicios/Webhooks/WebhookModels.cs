/*
 * Plain data holders: WebhookDto carries one subscription for the admin, and WebhookEnvio carries
 * one queued send as the dispatcher reads it.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Webhooks;

/// <summary>DTO de un webhook suscrito para el admin.</summary>
public class WebhookDto
{
    public int IdWebhook { get; set; }
    public string Nombre { get; set; } = "";
    public string Url { get; set; } = "";
    public string Eventos { get; set; } = nsn.dltr(8913);
    public string? Secreto { get; set; }
    public bool TieneSecreto { get; set; }
    public bool Activo { get; set; } = true;
}

/// <summary>Tupla de envío pendiente que el worker procesa.</summary>
public class WebhookEnvio
{
    public long IdEnvio { get; set; }
    public int IdWebhook { get; set; }
    public string Evento { get; set; } = "";
    public string Payload { get; set; } = "";
    /// <summary>
    /// Attempts already made before this send; the dispatcher adds one and passes it to the backoff
    /// calculation on failure.
    /// </summary>
    public int Intentos { get; set; }
    public string Url { get; set; } = "";
    public string? Secreto { get; set; }
}
