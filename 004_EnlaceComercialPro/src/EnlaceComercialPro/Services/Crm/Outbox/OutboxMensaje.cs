namespace EnlaceComercialPro.Services.Crm.Outbox;

/// <summary>Entrada del outbox. Mapeada 1:1 con ECRMP_OutboxMensajes.</summary>
public class OutboxMensaje
{
    public long IdMensaje { get; set; }
    /// <summary>Hoy sólo "EMAIL".</summary>
    public string Canal { get; set; } = "EMAIL";
    public string Destinatario { get; set; } = "";
    public string? Asunto { get; set; }
    public string? CuerpoTexto { get; set; }
    public string? CuerpoHtml { get; set; }
    public int? AccountId { get; set; }
    public int? IdProspecto { get; set; }
    public int? IdTicket { get; set; }
    /// <summary>
    /// Only PENDIENTE rows are picked up. ENVIADO and FALLIDO are final.
    /// </summary>
    public string Estado { get; set; } = "PENDIENTE"; // PENDIENTE|ENVIANDO|ENVIADO|FALLIDO
    /// <summary>
    /// Number of failed attempts so far.
    /// </summary>
    public int Intentos { get; set; }
    public string? UltimoError { get; set; }
    public DateTime FechaCreacion { get; set; }
    /// <summary>
    /// Earliest time the row may be taken. It is rewritten to the next retry time after each
    /// failure.
    /// </summary>
    public DateTime FechaProgramada { get; set; }
    public DateTime? FechaEnvio { get; set; }
    public string? CreadoPor { get; set; }
}

/// <summary>Request para encolar un envío. El dispatcher se encarga del resto.</summary>
public class EncolarEmailRequest
{
    /// <summary>
    /// Zero is treated the same as null by the dispatcher.
    /// </summary>
    public int? AccountId { get; set; }          // null → primera cuenta SMTP activa
    public string Destinatario { get; set; } = "";
    public string Asunto { get; set; } = "";
    public string? CuerpoTexto { get; set; }
    public string? CuerpoHtml { get; set; }
    public int? IdProspecto { get; set; }
    public int? IdTicket { get; set; }
    /// <summary>
    /// When null, the insert uses the database's GETDATE() at insert time.
    /// </summary>
    public DateTime? ProgramarPara { get; set; } // null → ahora
}
