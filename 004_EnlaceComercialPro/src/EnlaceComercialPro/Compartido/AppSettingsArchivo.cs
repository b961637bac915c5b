/*
 * The portal's appsettings.json and its write lock, as CambioEmpresaFisicoServicio calls them.
 * Written from its caller over ArchivoConfiguracion, so both share one file and one lock.
 */
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Services;

public static class AppSettingsArchivo
{
    public static string ObtenerRuta() => ArchivoConfiguracion.Ruta;

    public static IDisposable BloquearEscritura(int milisegundos) =>
        ArchivoConfiguracion.BloquearAsync(milisegundos).GetAwaiter().GetResult();
}
