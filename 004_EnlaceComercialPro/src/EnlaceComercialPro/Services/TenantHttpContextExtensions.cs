namespace EnlaceComercialPro.Services;

/// <summary>El tenant (empresa) de la peticion, tal como lo deja EmpresaCookieMiddleware.</summary>
public static class TenantHttpContextExtensions
{
    public static string? GetEmpresaId(this HttpContext context) => context.Items["TenantId"] as string;

    /// <summary>Modo de desarrollo multi-tenant (TenantDev:Enabled=true).</summary>
    public static bool IsTenantDevMode(this HttpContext context) =>
        context.RequestServices.GetService<IConfiguration>()?.GetValue<bool>("TenantDev:Enabled") == true;
}

/// <summary>Roles que pasan por alto la lista de empresas permitidas.</summary>
public static class RoleConstants
{
    public const string Admin = "Admin";
    public const string ADMIN_JEFE = "AdminJefe";
    public const string ManagementRole = "SuperAdmin";
}

/// <summary>Constantes de rutas y formato de la configuracion de los bridges.</summary>
public static class EnlaceConstants
{
    public const char SemicolonChar = ';';
    public const char HyphenChar = '-';
    public const char UnderscoreChar = '_';
    public const string RutaConfigDirectory = "EnlaceComercialPro_Data";
    public const string BridgeConfigFile = "SDKBridge";
    public const string RutaConfigFile = "appsettings.json";
    public const int ConnectionTimeout32 = 32;
}

/// <summary>Claims del portal que identifican el tenant.</summary>
public static class AuthClaimTypes
{
    public const string TenantId = "univers";
}
