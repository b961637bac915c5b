/*
 * Contract matching the plain WhatsApp one for webhooks and text. It adds a media hook that
 * returns bool for whether a sender's message was processed.
 */
using System.Text.Json;

namespace EnlaceComercialPro.Services
{
    public interface IWhatsAppAIService
    {
        Task HandleIncomingWebHookAsync(JsonElement root);
        Task<bool> SendTextMessageAsync(string to, string message);
        Task<bool> TryProcesarMediaChoferAsync(string from, JsonElement message, string type);
    }
}
