/*
 * The main (users and access) database's connection string as ContabAcceso reads it: the
 * DBCommercialOne connection the setup wizard writes, ENC: form decoded. Written from its callers.
 */
namespace EnlaceComercialPro.Services.Contabilidad;

public static class ConfiguracionPrincipal
{
    public static string? ConnectionPrincipal(this IConfiguration cfg)
    {
        var cs = cfg.GetSecureConnectionString("DBCommercialOne");
        return string.IsNullOrWhiteSpace(cs) ? null : cs;
    }
}
