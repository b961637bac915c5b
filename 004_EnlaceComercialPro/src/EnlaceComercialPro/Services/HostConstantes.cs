namespace EnlaceComercialPro.Services;

/// <summary>Variables de entorno que lee el host.</summary>
public static class EnlaceVarEntorno
{
    public const string OrigenesFrontend = "ECP_FRONTEND_ORIGINS";
}

/// <summary>Clave y textos de los origenes CORS del host.</summary>
public static class HostConstantes
{
    public const string ClaveCors = "Cors:Origenes";
    public const string Separador = ",";
    public const string CorsConfiguradoMarca = "[CORS] Configurado: ";
    public const string CorsConfiguradoError = "[CORS] Error: ";
}
