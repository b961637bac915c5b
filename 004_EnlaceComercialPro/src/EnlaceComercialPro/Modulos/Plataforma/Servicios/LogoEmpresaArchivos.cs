/*
 * Writes logo bytes to disk. Per-company logos go to the logos folder. The general logo goes under
 * the web root with up to three tries, plus a best-effort copy under the common application data
 * folder.
 */
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Guarda el logo en disco: el de cada empresa en la carpeta de logos, y el
/// general bajo wwwroot, con reintentos y una copia en ProgramData. La
/// devuelta es la ruta principal.
/// </summary>
public static class LogoEmpresaArchivos
{
    public static async Task GuardarDeEmpresaAsync(string empresa, byte[] datos)
    {
        // Creating the folder does nothing when it already exists, and the write then overwrites
        // any earlier logo for that company.
        Directory.CreateDirectory(Constants.FolderNames.Logos);
        await File.WriteAllBytesAsync(Constants.FolderNames.RutaLogoEmpresa(empresa), datos);
    }

    public static async Task<string> GuardarGeneralAsync(string webRootPath, string contentRootPath,
        byte[] datos)
    {
        // A blank web root, or one whose path contains temp, is replaced by the web-root folder
        // under the content root.
        var webRoot = string.IsNullOrWhiteSpace(webRootPath)
        || webRootPath.ToLower().Contains("temp")
        || webRootPath.ToLower().Contains("appdata\\local\\temp")
        ? Path.Combine(contentRootPath, Constants.FolderNames.WebRoot)
        : webRootPath;
        var imagesFolder = Path.Combine(webRoot, Constants.FolderNames.Imagenes);
        if (!Directory.Exists(imagesFolder)) Directory.CreateDirectory(imagesFolder);
        var ruta = Path.Combine(imagesFolder, Constants.FolderNames.LogoLocalFile);
        var disco = ruta;
        // Refresco con reintentos para estados efímeros del disco.
        for (var intento = 3; intento > 0; intento--)
        {
            // The write gets three attempts with 800 ms pauses between them. An IOException on the
            // last attempt, or any other exception at once, goes to the caller.
            try
            {
                await File.WriteAllBytesAsync(ruta, datos);
                break;
            }
            catch (IOException) when (intento > 1)
            {
                await Task.Delay(800);
            }
        }
        // Failures writing the backup copy are ignored, and the main path is returned either way.
        try
        {
            var alt = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            Constants.FolderNames.DataRoot, Constants.FolderNames.StorageRoot);
            if (!Directory.Exists(alt)) Directory.CreateDirectory(alt);
            await File.WriteAllBytesAsync(Path.Combine(alt, "logo_local.png"), datos);
        }
        catch
        {
        }
        return disco;
    }
}
