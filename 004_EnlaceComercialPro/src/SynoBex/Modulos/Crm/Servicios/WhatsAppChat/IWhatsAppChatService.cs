/*
 * Contract for WhatsApp chat. It records inbound messages from a webhook JSON payload and outbound
 * messages by phone, lists conversations and history with row limits that default to 200 and 300,
 * and checks both access to a phone for a soloDe value and whether the messaging window is open.
 * Opt-outs and timed bot pauses are also keyed by phone number, and BotPausadoHastaAsync returns
 * null when it has no end time.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppChat;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppChat;

public interface IWhatsAppChatService
{
    Task RegistrarDesdeWebhookAsync(JsonElement root);
    Task RegistrarSalienteAsync(string telefono, string tipo, string texto, string? waId);
    Task<IEnumerable<WaConversacion>> ListarConversacionesAsync(string soloDe, int limite = 200);
    Task<bool> PuedeSobreTelefonoAsync(string telefono, string soloDe);
    Task<IEnumerable<WaMensaje>> HistorialAsync(string telefono, int limite = 300);
    Task<bool> VentanaAbiertaAsync(string telefono);
    // Opt-outs, pausa del bot y reanudación.
    Task RegistrarOptOutAsync(string telefono, int? idProspecto, string? motivo, string origen);
    Task<bool> EstaOptOutAsync(string telefono);
    Task PausarBotAsync(string telefono, TimeSpan duracion, string por);
    Task<DateTime?> BotPausadoHastaAsync(string telefono);
    Task ReanudarBotAsync(string telefono);
}
