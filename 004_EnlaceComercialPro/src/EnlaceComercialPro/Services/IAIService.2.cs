/*
 * Abstracts AI text generation from a prompt and optional system prompt, returning plain text, a
 * result typed as T that may be null, or a reply about an image passed as bytes plus MIME type.
 */
using System.Threading.Tasks;

namespace EnlaceComercialPro.Services
{
    public interface IAIService
    {
        Task<string> GetCompletionAsync(string prompt, string? systemPrompt = null);
        Task<T?> GetStructuredCompletionAsync<T>(string prompt, string? systemPrompt = null);
        Task<string> GetVisionCompletionAsync(string prompt, byte[] imageBytes, string mimeType, string? systemPrompt = null);
    }
}
