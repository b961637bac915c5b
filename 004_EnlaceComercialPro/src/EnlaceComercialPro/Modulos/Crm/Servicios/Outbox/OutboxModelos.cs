/*
 * Two plain data classes with no behavior: OutboxMensaje mirrors a crm.OutboxMensaje row, and
 * EncolarEmailRequest carries a caller's email to queue.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;

/// <summary>
/// Mensaje en crm.OutboxMensaje para entrega asíncrona.
/// </summary>
public class OutboxMensaje
{
    public long IdMensaje { get; set; }
    /// <summary>
    /// New instances default to the Email channel.
    /// </summary>
    public string Canal { get; set; } = "Email";
    public string Destinatario { get; set; } = "";
    public string? Asunto { get; set; }
    public string? CuerpoTexto { get; set; }
    public string? CuerpoHtml { get; set; }
    public int? AccountId { get; set; }
    public int? IdProspecto { get; set; }
    public int? IdTicket { get; set; }
    /// <summary>
    /// Starts as Pendiente, while Intentos starts at zero and FechaEnvio at null.
    /// </summary>
    public string Estado { get; set; } = "Pendiente";
    public int Intentos { get; set; }
    public string? UltimoError { get; set; }
    public DateTime FechaCreacion { get; set; }
    /// <summary>
    /// Unlike the request's nullable ProgramarPara, this date always holds a value,
    /// DateTime.MinValue if never set.
    /// </summary>
    public DateTime FechaProgramada { get; set; }
    public DateTime? FechaEnvio { get; set; }
    public string? CreadoPor { get; set; }
    public bool PermiteBaja { get; set; }
    // Column names of sis.OutboxMensajes that OutboxService reads back.
    public long Id { set => IdMensaje = value; }
    public string Tipo { set => Canal = value; }
    public int IntentosEnvio { set => Intentos = value; }
}

/// <summary>
/// Datos para encolar un correo en crm.OutboxMensaje.
/// </summary>
public class EncolarEmailRequest
{
    public int? AccountId { get; set; }
    public string Destinatario { get; set; } = "";
    public string Asunto { get; set; } = "";
    public string? CuerpoTexto { get; set; }
    public string? CuerpoHtml { get; set; }
    public int? IdProspecto { get; set; }
    public int? IdTicket { get; set; }
    /// <summary>
    /// Null means no scheduled time was given; nothing here fills one in.
    /// </summary>
    public DateTime? ProgramarPara { get; set; }
    public bool PermiteBaja { get; set; }
}
