// Written from its caller (IaUsageController): the connection string of a company, from the program's settings.
// The program keeps one company connection, ConexionIBC (stored encrypted), which is company 1.
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Services;

public static class ConexionHelper
{
    public static string ResolverPorEmpresa(IConfiguration cfg, int empresaId)
    {
        if (empresaId != 1) throw new ArgumentOutOfRangeException(nameof(empresaId));
        var enc = cfg.GetConnectionString("ConexionIBC") ?? "";
        if (string.IsNullOrWhiteSpace(enc)) throw new InvalidOperationException("ConexionIBC no está configurada.");
        return SecureConfigService.Decrypt(enc);
    }
}
