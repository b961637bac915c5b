using System.Text.Json;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Services
{
    public interface IWhatsAppAIService
    {
        Task HandleIncomingWebHookAsync(JsonElement root);
        /// <summary>
        /// Returns a success flag for sending one text to one recipient.
        /// </summary>
        Task<bool> SendTextMessageAsync(string to, string message);
    }
}
