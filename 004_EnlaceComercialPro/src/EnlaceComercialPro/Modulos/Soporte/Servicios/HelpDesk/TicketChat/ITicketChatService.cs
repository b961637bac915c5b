/*
 * Public ticket chat contract: a per-ticket token and link, token validation, reading public
 * messages from a given Id, and adding client messages.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.TicketChat;

public interface ITicketChatService
{
    Task<string> ObtenerOCrearTokenAsync(int idTicket);
    Task<string?> ConstruirLinkAsync(int idTicket);
    Task<TicketChatContexto?> ValidarTokenAsync(string token);
    Task<IEnumerable<ChatMensajeDto>> MensajesPublicosAsync(int idTicket, int desdeId);
    Task<int?> AgregarMensajeClienteAsync(int idTicket, string cuerpo);
}
