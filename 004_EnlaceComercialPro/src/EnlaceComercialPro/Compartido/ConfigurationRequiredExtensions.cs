using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Services;

/// <summary>Reads a secret that must come from configuration or the environment; an absent key reads as "".</summary>
public static class ConfigurationRequiredExtensions
{
    public static string GetRequired(this IConfiguration config, string key) => config[key] ?? "";
}
