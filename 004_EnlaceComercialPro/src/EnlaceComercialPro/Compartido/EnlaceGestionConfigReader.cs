/*
 * Reads a named connection string for IaUsoBase (the global catalogue's connection), the way the
 * program reads its other connection strings (ConfigurationExtensions.GetSecureConnectionString).
 * Written from its caller.
 */
namespace EnlaceComercialPro.Services;

public static class EnlaceGestionConfigReader
{
    public static string? ExplicarCadenaIntegraciones(IConfiguration cfg, string nombre) => cfg.GetSecureConnectionString(nombre);
}
