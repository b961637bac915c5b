/*
 * One writer at a time on a settings file: the program's settings-file lock
 * (ArchivoConfiguracion.BloquearAsync). Written from its caller, CredencialesIntegracion.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class ConfiguracionJsonLock
{
    private const int EsperaMs = 10000;

    public static Task<IDisposable> EnterAsync() => ArchivoConfiguracion.BloquearAsync(EsperaMs);
}
