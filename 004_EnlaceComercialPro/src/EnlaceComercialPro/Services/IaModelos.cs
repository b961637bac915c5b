/*
 * Picks chat and embedding model names for each AI provider from configured values, estimates
 * per-token prices, and counts PDF pages. Gemini and embedding names are trimmed, and are replaced
 * by the built-in default when blank or when they match a retired-name pattern. Groq and Claude
 * names are replaced by the default only when blank. DelProveedor sends a provider name to the
 * right resolver through a caller-supplied configuration lookup, and Tarifa maps a provider and
 * model to a price pair by substring matching.
 */
using System.Text;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Regla del catálogo de modelos del asistente de IA. Capa compartida, sin HttpClient ni BD.
///
/// Política de versiones: aquí no vive ningún nombre de modelo fijo salvo las omisiones. Cada
/// consumidor resuelve su modelo desde una clave de configuración; si está vacía, usa la omisión;
/// y si un modelo retirado llega almacenado, se sustituye por la omisión vigente.
/// </summary>
public static class IaModelos
{
    /// <summary>Omisión estable interna de Groq.</summary>
    public const string GroqPorOmision = "llama-3.3-70b-versatile";

    /// <summary>Omisión estable interna de Gemini.</summary>
    public const string GeminiPorOmision = "gemini-3.6-flash";

    /// <summary>Omisión estable interna de Claude.</summary>
    public const string ClaudePorOmision = "claude-sonnet-4-6";

    /// <summary>Modelo por omisión de los embeddings.</summary>
    public const string EmbeddingPorOmision = "gemini-embedding-001";

    /// <summary>Dimensión del vector de embedding. Cualquier modelo nuevo debe emitir esta misma.</summary>
    public const int EmbeddingDimension = 768;

    /// <summary>Certifica si un modelo de Gemini pertenece ya a la generación retirada y debe sustituirse por la vigente.</summary>
    public static bool GeminiRetirado(string? modelo)
    {
        // A blank name is not treated as retired, so callers fall through to their own blank
        // handling.
        if (string.IsNullOrWhiteSpace(modelo))
        {
            return false;
        }
        // The match is trimmed and case-insensitive, and catches names starting with gemini-1. or
        // gemini-2.0. For example, " Gemini-2.0-flash" and "gemini-1.5-pro" match, while
        // "gemini-2.5-flash" does not.
        return PatronGeminiRetirado.IsMatch(modelo.Trim());
    }

    /// <summary>Certifica si un embedding de Gemini está retirado y debe sustituirse.</summary>
    public static bool EmbeddingRetirado(string? modelo)
    {
        if (string.IsNullOrWhiteSpace(modelo))
        {
            return false;
        }
        // Matches names starting with embedding- or text-embedding-, so the default
        // gemini-embedding-001 never counts as retired.
        return PatronEmbeddingRetirado.IsMatch(modelo.Trim());
    }

    /// <summary>Resuelve el modelo de Gemini a usar: el de configuración o la omisión si viene vacío o retirado.</summary>
    public static string Gemini(string? configurado)
    {
        if (string.IsNullOrWhiteSpace(configurado) || GeminiRetirado(configurado))
        {
            return GeminiPorOmision;
        }
        // The name is returned trimmed, so surrounding spaces in configuration never reach
        // callers.
        return configurado.Trim();
    }

    /// <summary>Resuelve el modelo de embeddings a usar: el de configuración o el estable si viene vacío o retirado.</summary>
    public static string Embedding(string? configurado)
    {
        if (string.IsNullOrWhiteSpace(configurado) || EmbeddingRetirado(configurado))
        {
            return EmbeddingPorOmision;
        }
        return configurado.Trim();
    }

    /// <summary>Resuelve el modelo de Groq: el configurado o la omisión si está vacío.</summary>
    public static string Groq(string? configurado)
    {
        // Unlike Gemini, no retired check applies here; any non-blank value is used as configured.
        if (!string.IsNullOrWhiteSpace(configurado))
        {
            return configurado.Trim();
        }
        return GroqPorOmision;
    }

    /// <summary>Resuelve el modelo de Claude: el configurado o la omisión si está vacío.</summary>
    public static string Claude(string? configurado)
    {
        if (!string.IsNullOrWhiteSpace(configurado))
        {
            return configurado.Trim();
        }
        return ClaudePorOmision;
    }

    /// <summary>Resuelve el modelo de chat por proveedor desde su clave de configuración <c>Modelo:{Proveedor}</c>;
    /// un proveedor no reconocido se trata como Claude.</summary>
    public static string DelProveedor(string proveedor, Func<string, string?> cfg)
    {
        // The provider comparison ignores case. Anything other than Gemini or Groq, including
        // null, resolves through Claude's key.
        if (string.Equals(proveedor, IaConstantes.Proveedor_Gemini, StringComparison.OrdinalIgnoreCase))
        {
            // cfg is called once, with the chosen provider's key only.
            return Gemini(cfg(EnlaceConfigClaves.ModeloGemini));
        }
        if (string.Equals(proveedor, IaConstantes.Proveedor_Groq, StringComparison.OrdinalIgnoreCase))
        {
            return Groq(cfg(EnlaceConfigClaves.ModeloGroq));
        }
        return Claude(cfg(EnlaceConfigClaves.ModeloClaude));
    }

    /// <summary>Tarifa de un modelo, en dólares por millón de tokens (entrada, salida), o nulo si el proveedor
    /// no está en la tabla. Los precios no tienen API, así que una tabla propia los incorpora.</summary>
    public static (double EntradaPorMillon, double SalidaPorMillon)? Tarifa(string proveedor, string? modelo)
    {
        // The model is lower-cased once, so every check below is case-insensitive; a null model
        // becomes empty and falls to each provider's last branch.
        string m = (modelo ?? "").ToLowerInvariant();
        if (string.Equals(proveedor, IaConstantes.Proveedor_Claude, StringComparison.OrdinalIgnoreCase))
        {
            // opus is checked before haiku, and any other Claude name gets the sonnet price.
            if (m.Contains("opus")) return (5.0, 25.0);
            if (m.Contains("haiku")) return (1.0, 5.0);
            return (3.0, 15.0); // sonnet, y el resto de la serie sin identificar
        }
        if (string.Equals(proveedor, IaConstantes.Proveedor_Gemini, StringComparison.OrdinalIgnoreCase))
        {
            // Order matters. pro-preview is checked before 3.6-pro, so "gemini-3.6-pro-preview"
            // costs (2.0, 12.0). flash-lite is checked before flash, which it contains, so
            // "gemini-3.6-flash-lite" gives (0.10, 0.40).
            if (m.Contains("pro-preview")) return (2.0, 12.0); // gemini-3-pro-preview
            if (m.Contains("3.6-pro")) return (2.5, 17.0);
            if (m.Contains("flash-lite")) return (0.10, 0.40);
            if (m.Contains("flash")) return (0.50, 3.0);
            return (1.25, 10.0); // pro, y el resto de la 2.5 sin identificar
        }
        if (string.Equals(proveedor, IaConstantes.Proveedor_Groq, StringComparison.OrdinalIgnoreCase))
        {
            // Groq is priced at zero for any model.
            return (0.0, 0.0);
        }
        // Any other provider yields null rather than a guessed price.
        return null;
    }

    /// <summary>PDF en binario: cuántas páginas trae, contando los objetos <c>/Type /Page</c> (sin los nodos
    /// <c>/Type /Pages</c> del árbol de páginas).</summary>
    public static int PaginasPdf(byte[]? pdf)
    {
        if (pdf == null || pdf.Length == 0)
        {
            return 0;
        }
        // Latin1 maps each byte to exactly one char, so any binary content decodes without error.
        // The \b after Page rejects /Pages because s is a word character, and \s* also matches
        // /Type/Page written without a space.
        return Regex.Matches(Encoding.Latin1.GetString(pdf), @"/Type\s*/Page\b").Count;
    }

    /// <summary>
    /// Static field initializers run before the class is first used, so these patterns are ready
    /// even though they are declared after the methods.
    /// </summary>
    private static readonly Regex PatronGeminiRetirado = new Regex(@"^gemini-(1\.|2\.0)", RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);
    private static readonly Regex PatronEmbeddingRetirado = new Regex(@"^(embedding-|text-embedding-)", RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);
}
