namespace EnlaceComercialPro.Services;

/// <summary>Carpetas del portal bajo la carpeta comun de datos del equipo.</summary>
public static class EnlaceConstantes
{
    public const string CarpetaRaiz = "EnlaceComercialPro_Data";
    public const string CarpetaWeb = "web";
    public const string CarpetaMarca = "marca";

    public static string RutaAppSettingsLocal() =>
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), CarpetaRaiz, "config", "appsettings.local.json");
}
