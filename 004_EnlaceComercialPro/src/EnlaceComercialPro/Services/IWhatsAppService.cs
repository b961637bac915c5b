/*
 * Contract for WhatsApp messaging: it takes a parsed webhook JSON root, and it sends plain text or
 * named templates, with optional body parameters, and reports success as a bool.
 */
using System.Text.Json;

namespace EnlaceComercialPro.Services
{
    public interface IWhatsAppService
    {
        Task HandleIncomingWebHookAsync(JsonElement root);
        Task<bool> SendTextMessageAsync(string to, string message);
        Task<bool> SendTemplateMessageAsync(string to, string templateName, string languageCode = "es_MX", string[]? bodyParams = null);
    }
}
