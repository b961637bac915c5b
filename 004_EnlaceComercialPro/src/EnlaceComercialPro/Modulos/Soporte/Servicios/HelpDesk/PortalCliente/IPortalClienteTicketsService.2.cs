/*
 * Every method takes a beid, so each portal read, reply or creation is tied to one client value;
 * creation also takes the contact's name, email and optional phone.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.PortalCliente;

/// <summary>
/// Lectura/respuesta/creación de tickets desde el portal de cliente.
/// </summary>
public interface IPortalClienteTicketsService
{
    Task<IReadOnlyList<ClienteTicketItem>> ListarAsync(long beid);
    Task<ClienteTicketDetalle?> DetalleAsync(int idTicket, long beid);
    Task<bool> ResponderAsync(int idTicket, long beid, string cuerpo, string? remitente);
    Task<int> CrearAsync(long beid, string titulo, string? descripcion, string? remitente, string nombreCliente, string correo, string? telefono);
}
