/*
 * Reads the active AI provider from configuration, with Anthropic as the default. From it, these
 * methods derive the provider's API key and whether text and image features can be offered.
 */
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Metadata del proveedor de IA activo, leída de la configuración.
/// </summary>
public static class IaProviderInfo
{
    /// <summary>Proveedor de IA activo. Default Anthropic.</summary>
    public static string Activo(IConfiguration cfg) => cfg["ActiveIaProvider"] ?? "Anthropic";

    /// <summary>API key efectiva del proveedor activo.</summary>
    public static string Key(IConfiguration cfg)
    {
        var activo = Activo(cfg);
        // Names are compared ignoring case. Any provider other than OpenAI or Ollama, including an
        // unknown one, reads Anthropic:ApiKey, and a missing key becomes an empty string.
        var key = activo.Equals("OpenAI", StringComparison.OrdinalIgnoreCase)
            ? cfg["OpenAI:ApiKey"]
            : activo.Equals("Ollama", StringComparison.OrdinalIgnoreCase)
                ? cfg["Ollama:ApiKey"]
                : cfg["Anthropic:ApiKey"];
        return (key ?? "").Trim();
    }

    /// <summary>Hay proveedor de texto utilizable (API key configurada).</summary>
    public static bool TextoDisponible(IConfiguration cfg) => Key(cfg).Length > 0;

    /// <summary>El proveedor activo soporta imágenes.</summary>
    public static bool SoportaVision(IConfiguration cfg)
    {
        var activo = Activo(cfg);
        // Only OpenAI and Ollama count, so the default Anthropic returns false.
        if (activo.Equals("OpenAI", StringComparison.OrdinalIgnoreCase)) return true;
        return activo.Equals("Ollama", StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// An image-capable provider with a blank key, such as OpenAI, reports false.
    /// </summary>
    public static bool VisionDisponible(IConfiguration cfg)
        => SoportaVision(cfg) && Key(cfg).Length > 0;
}
