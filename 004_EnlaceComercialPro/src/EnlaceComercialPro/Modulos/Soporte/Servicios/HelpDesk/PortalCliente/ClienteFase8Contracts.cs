/*
 * Data shapes for a ticket's detail view: the ticket summary plus its list of messages, each
 * message having a sender, body and creation date.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.PortalCliente;

/// <summary>Un mensaje dentro del hilo de un ticket visible al cliente.</summary>
public class ClienteMensajeItem
{
    public int IdMensaje { get; set; }
    /// <summary>
    /// Starts as an empty string rather than null.
    /// </summary>
    public string Remitente { get; set; } = "";
    public string Cuerpo { get; set; } = "";
    public DateTime FechaCreacion { get; set; }
}

/// <summary>Detalle de un ticket con su hilo de mensajes para el portal del cliente.</summary>
public class ClienteTicketDetalle
{
    /// <summary>
    /// Starts as a new instance, so a fresh detail always has a ticket object.
    /// </summary>
    public ClienteTicketItem Ticket { get; set; } = new();
    /// <summary>
    /// Starts as an empty list, so code can loop over it safely when there are no messages.
    /// </summary>
    public List<ClienteMensajeItem> Mensajes { get; set; } = [];
}
