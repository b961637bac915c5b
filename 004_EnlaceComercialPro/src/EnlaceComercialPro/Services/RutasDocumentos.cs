/*
 * Picks the base folder for client documents. A configured RutaDocumentos is used as-is unless it
 * is empty or equals the fallback path. The fallback is kept only when explicitly configured and
 * the cached folder probe succeeds; otherwise a folder under the running user's profile is
 * returned.
 */
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Resolución de las rutas de documentos: la ruta de ejemplo que muestra la pantalla,
/// la ruta predeterminada en este sistema y el directorio base que efectivamente se usa
/// (config RutaDocumentos -> respaldo -> ruta predeterminada).
/// </summary>
public static class RutasDocumentos
{
    /// <summary>Ruta de ejemplo que se muestra como formato del campo Ruta.</summary>
    public const string RutaEjemplo = @"C:\Ruta\A\Documentos\Britevex";

    private const string RutaRespaldo = @"C:\Ruta\A\Documentos";

    /// <summary>Ruta predeterminada en este sistema, bajo el perfil del usuario de Windows
    /// con el que se ejecuta la app.</summary>
    public static string RutaPredeterminada =>
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Documentos", "EnlaceComercialPro", "Evidencias");

    /// <summary>Directorio donde se guardan documentos: configuración RutaDocumentos ->
    /// respaldo (solo si el disco está disponible) -> ruta predeterminada.</summary>
    public static string Base(Microsoft.Extensions.Configuration.IConfiguration config)
    {
        var cfg = (config.GetValue<string>("RutaDocumentos") ?? "").Trim();
        // Trailing slashes and letter case are ignored, so "c:\ruta\a\documentos\" counts as the
        // fallback.
        var esRespaldo = cfg.Length == 0
            || cfg.TrimEnd('\\', '/').Equals(RutaRespaldo, StringComparison.OrdinalIgnoreCase);
        if (!esRespaldo) return cfg;                                       // lo que ponga el despliegue
        // An empty setting skips the probe and always ends at RutaPredeterminada.
        if (cfg.Length > 0 && DiscoRedDisponible.Value) return cfg;        // respaldo explícito alcanzable
        return RutaPredeterminada;                                         // sin ruta -> ruta predeterminada
    }

    /// <summary>
    /// Evaluated once per process on first use. It is true when C:\Instalados exists and has at
    /// least one subdirectory at any depth, and also true if the check throws.
    /// </summary>
    private static readonly Lazy<bool> DiscoRedDisponible = new(() =>
    {
        try { return Directory.Exists(@"C:\Instalados")
                  && Directory.EnumerateDirectories(@"C:\Instalados", "*", SearchOption.AllDirectories).Any(); }
        catch { return true; }
    });
}
