/*
 * AI completion contract: plain text, a reply typed as T, and a vision call sending image bytes
 * with their MIME type; each accepts an optional system prompt.
 */
using System.Threading.Tasks;

namespace EnlaceComercialPro.Services
{
    public interface IAIService
    {
        Task<string> GetCompletionAsync(string prompt, string? systemPrompt = null);
        Task<T> GetStructuredCompletionAsync<T>(string prompt, string? systemPrompt = null);
        Task<string> GetVisionCompletionAsync(string prompt, byte[] imageBytes, string mimeType, string? systemPrompt = null);
    }
}
