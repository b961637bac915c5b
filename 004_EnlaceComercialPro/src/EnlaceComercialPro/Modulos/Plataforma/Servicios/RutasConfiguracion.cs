/*
 * Builds the configuration folder path under the current user's profile, plus persistent.json and
 * the respaldos folder inside it. Paths are recomputed on every read, and nothing is created on
 * disk.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Rutas compartidas de la carpeta de configuración (Environment.SpecialFolder.UserProfile\EnlaceSuite\Configuracion)
/// </summary>
public static class RutasConfiguracion
{
    public static string CarpetaConfig =>
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "EnlaceSuite", "Configuracion");

    public static string PersistentJson => Path.Combine(CarpetaConfig, "persistent.json");
    public static string CarpetaRespaldos => Path.Combine(CarpetaConfig, "respaldos");
}
