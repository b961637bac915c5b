/*
 * Declares the portal ticket operations and the ticket row that the listing and detail queries
 * fill by column name.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.PortalCliente;

public interface IPortalClienteTicketsService
{
    Task<IReadOnlyList<ClienteTicketItem>> ListarAsync(long beid);
    Task<ClienteTicketDetalle?> DetalleAsync(int idTicket, long beid);
    Task<bool> ResponderAsync(int idTicket, long beid, string? cuerpo, string? remitente);
    Task<int> CrearAsync(long beid, string titulo, string? descripcion, string? remitente, string? nombreCliente, string? correo, string? telefono);
}

/// <summary>
/// Property names match the SELECT aliases of the portal queries, which is how Dapper fills them.
/// </summary>
public class ClienteTicketItem
{
    public int IdTicket { get; set; }
    public string Titulo { get; set; } = "";
    public string Estado { get; set; } = "";
    public string Prioridad { get; set; } = "";
    public DateTime FechaCreacion { get; set; }
    /// <summary>
    /// Null when the ticket has no public messages.
    /// </summary>
    public DateTime? UltimaRespuesta { get; set; }
    public string? Descripcion { get; set; }
    public DateTime? SlaVencimiento { get; set; }
    public DateTime? FechaCierre { get; set; }
}
