/*
 * Holds one customer satisfaction survey invitation for a ticket, with its send details, the
 * customer's rating, comment and confirmation, plus ticket and prospect fields filled only when
 * read through the joined view. Ids and the hash are non-nullable, so an invitation can exist
 * before it is sent or answered.
 */
using System;

namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

/// <summary>
/// Invitación CSAT — encuesta de satisfacción del cliente enviada post-cierre de ticket.
/// Cada invitación tiene un hash único que el cliente usa para responder vía link publico.
/// </summary>
public class CsatInvitacion
{
    public int IdInvitacion { get; set; }
    /// <summary>
    /// Links the invitation to the ticket it surveys.
    /// </summary>
    public int IdTicket { get; set; }
    public string HashUnico { get; set; } = "";
    public string? EmailEnviado { get; set; }
    public DateTime? FechaEnvio { get; set; }
    public DateTime? FechaRespuesta { get; set; }

    /// <summary>1-5. Null si el cliente no calificó aún.</summary>
    public byte? Calificacion { get; set; }
    public string? Comentario { get; set; }

    // Campos C2 (enriquecimiento)
    /// <summary>'confirmed_by_client' | 'rejected'. Null = sin respuesta aún.</summary>
    public string? Confirmacion { get; set; }
    public string? MotivoRechazo { get; set; }

    // Joined-only (no persisten; cargan desde la VIEW v_csat_dashboard)
    public string? TicketTitulo { get; set; }
    public string? ProspectoNombre { get; set; }
    public string? TicketEstado { get; set; }
    public string? TicketCodigo { get; set; }
    public bool TicketDescartado { get; set; }
}
