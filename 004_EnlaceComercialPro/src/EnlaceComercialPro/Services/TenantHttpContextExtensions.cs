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
    public const string OwnerAdmin = "OwnerAdmin";
    public const string Operador = "Operador";
    public const string EnlaceMigracion = "EnlaceMigracion";
    public const string MonitoreoReadOnly = "MonitoreoReadOnly";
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
    public const int GeneralDelayMs1000 = 1000;
    public const int GeneralDelayMs5000 = 5000;
    public const int AttemptCount5 = 5;
    public const string HotkeyRegisteredLogTag = "[HOTKEY] Ctrl+Alt+C";
}

/// <summary>Claims del portal que identifican el tenant.</summary>
public static class AuthClaimTypes
{
    public const string TenantId = "univers";
    public const string ClienteId = InternalApi.ClaimClienteId;
}
