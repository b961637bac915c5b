using System.Text.Json;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Services
{
    /// <summary>
    /// Has the same members as IWhatsAppAIService, so the two cannot be told apart by their
    /// contract.
    /// </summary>
    public interface IWhatsAppService
    {
        Task HandleIncomingWebHookAsync(JsonElement root);
        Task<bool> SendTextMessageAsync(string to, string message);
    }
}
