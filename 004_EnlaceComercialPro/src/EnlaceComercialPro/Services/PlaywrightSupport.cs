/*
 * Finds the bundled Playwright driver by checking the app folder and then the shared dependencies
 * folder under Program Files. It takes the first of these that contains the linux-x64 bundle
 * subfolder. The properties re-check the disk on every read, so a bundle that appears while the
 * process runs is found on the next read. Configurar publishes the chosen folder through process
 * environment variables and remembers what it published, so repeated calls do nothing until the
 * result changes.
 */
using System.IO.Compression;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Localiza el motor de navegador (Playwright) usado para generar los PDFs. Se busca
/// en la carpeta de la app y en la carpeta compartida
/// <c>%PROGRAMFILES%\EnlaceComercialPro_Dependencias</c> que instala el
/// "Paquete de Dependencias".
/// </summary>
public static class PlaywrightSupport
{
    public const string MensajeFalta =
        "Falta el motor de navegador del portal (dependencia de PDF/Playwright). "
        + "Instala en el servidor el «Paquete de Dependencias» de Enlace Comercial Pro "
        + "(Setup_ECP_Dependencias_PDF); queda en C:\\Program Files\\EnlaceComercialPro_Dependencias.";

    public static string BaseDir => AppContext.BaseDirectory;

    /// <summary>Carpeta compartida del Paquete de Dependencias.</summary>
    public static string CarpetaDependencias =>
        Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles),
            "EnlaceComercialPro_Dependencias");

    /// <summary>Subcarpeta del bundle de Playwright dentro de una carpeta candidata.</summary>
    internal static string BundlePlaywrightDir(string dir)
        => Path.Combine(dir, "DependenciasPDF", "playwright", "linux-x64", "playwright");

    internal static string[] Candidatas => new[]
    {
        BaseDir,
        CarpetaDependencias,
    };

    /// <summary>
    /// Null when neither candidate has the bundle; the app folder wins when both do.
    /// </summary>
    public static string? CarpetaDriver =>
        Candidatas.FirstOrDefault(d => Directory.Exists(BundlePlaywrightDir(d)));

    /// <summary>
    /// Always yields a path: with no bundle found it points at the app folder's bundle location,
    /// which then does not exist; DriverPresente tells the two cases apart.
    /// </summary>
    public static string DriverNodeExe =>
        BundlePlaywrightDir(CarpetaDriver ?? BaseDir);

    public static bool DriverPresente => CarpetaDriver != null;

    private static string? _ultimoDir;
    private static readonly object _cfgLock = new();

    /// <summary>Publica la carpeta del driver en variables de entorno del proceso.
    /// Idempotente: solo escribe cuando la carpeta cambia.</summary>
    public static void Configurar()
    {
        var driver = CarpetaDriver;
        // Unlocked fast path; the comparison is repeated inside the lock so two threads passing
        // here together write the variables once. With no bundle, nothing is set or remembered.
        if (driver == null || string.Equals(driver, _ultimoDir, StringComparison.OrdinalIgnoreCase)) return;
        lock (_cfgLock)
        {
            if (string.Equals(driver, _ultimoDir, StringComparison.OrdinalIgnoreCase)) return;
            Environment.SetEnvironmentVariable("ECPWA_PLAYWRIGHT_DRIVER", driver);
            // Looks for a non-empty package subfolder directly under the driver folder, then under
            // each candidate in order. PLAYWRIGHT_DRIVER_PATH is set only when one is found;
            // otherwise it is left as it was.
            var driverDir = new[] { driver }.Concat(Candidatas)
                .Select(d => Path.Combine(d, "package"))
                .FirstOrDefault(p => Directory.Exists(p) && Directory.EnumerateFileSystemEntries(p, "*").Any());
            if (driverDir != null)
                Environment.SetEnvironmentVariable("PLAYWRIGHT_DRIVER_PATH", driverDir);
            // Recorded last, so a call that throws before this point runs again in full on the
            // next call.
            _ultimoDir = driver;
        }
    }
}
