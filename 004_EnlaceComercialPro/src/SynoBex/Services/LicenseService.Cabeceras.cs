namespace SynoBex.Services;

internal partial class LicenseService
{
    /// <summary>Adds the X-Admin-Key header (LicenseApi:AdminKey) when a key is configured.</summary>
    private static void AddAdminKeyHeader(HttpContent content, string json, string? adminKey)
    {
        if (!string.IsNullOrWhiteSpace(adminKey))
            content.Headers.Add("X-Admin-Key", adminKey);
    }
}

/// <summary>Orquestador de modulos; nada lo crea en este codigo, asi que Instance queda en null.</summary>
public sealed class ModuleOrchestrator
{
    public static ModuleOrchestrator? Instance { get; set; }

    public Dictionary<string, int> UsoPorSistema() => new();
}
