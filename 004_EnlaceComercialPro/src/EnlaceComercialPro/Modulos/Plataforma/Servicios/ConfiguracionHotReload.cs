/*
 * Tells the host that a settings file it loads with reloadOnChange was rewritten, by stamping the
 * file's write time so its file watcher fires. Written from its caller, CredencialesIntegracion.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class ConfiguracionHotReload
{
    public static void NotificarCambioArchivo(string ruta)
    {
        if (File.Exists(ruta)) File.SetLastWriteTimeUtc(ruta, DateTime.UtcNow);
    }
}
