/*
 * The AI settings sections as the credentials screen shows them: the model each client uses when
 * none is set (the defaults GroqService, GeminiService and ClaudeService fall back to) and the
 * provider used when none is chosen (Groq, as ReglasNucleoPlataforma.ProveedorIa). Written from
 * their caller, CredencialesIntegracion.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class GroqSettings
{
    public const string DefaultProvider = nameof(ReglasNucleoPlataforma.Ia.Groq);
    public const string ModeloPorOmision = "llama-3.1-8b-instant";
    public static string ResolverModelo(string? modelo) => string.IsNullOrWhiteSpace(modelo) ? ModeloPorOmision : modelo.Trim();
}

public static class GeminiSettings
{
    public const string ModeloPorOmision = "gemini-1.5-flash";
    public static string ResolverModelo(string? modelo) => string.IsNullOrWhiteSpace(modelo) ? ModeloPorOmision : modelo.Trim();
}

public static class ClaudeSettings
{
    public const string ModeloPorOmision = "claude-haiku-4-5-20251001";
    public static string ResolverModelo(string? modelo) => string.IsNullOrWhiteSpace(modelo) ? ModeloPorOmision : modelo.Trim();
}
