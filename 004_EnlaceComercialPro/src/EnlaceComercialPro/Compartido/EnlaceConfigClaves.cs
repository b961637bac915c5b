/*
 * The configuration keys of the chat model per AI provider (IaModelos.DelProveedor: "Modelo:{Proveedor}").
 * Written from the callers.
 */
namespace EnlaceComercialPro.Services;

public static class EnlaceConfigClaves
{
    public const string ModeloGroq = "Modelo:Groq";
    public const string ModeloGemini = "Modelo:Gemini";
    public const string ModeloClaude = "Modelo:Claude";
}
