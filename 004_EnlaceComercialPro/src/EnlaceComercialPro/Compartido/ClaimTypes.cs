/*
 * Claim types the portal's filters read by name (RequiresPermissionAttribute). Written from its
 * callers: the role is the standard role claim that User.IsInRole reads, and the permissions are the
 * comma-separated "permisos" claim that RevalidacionSesion keeps current. Inside the
 * EnlaceComercialPro.Services namespaces this class hides System.Security.Claims.ClaimTypes, so the
 * standard types those files use (MovilUsuarios) answer the standard values.
 */
namespace EnlaceComercialPro.Services;

public static class ClaimTypes
{
    public const string Role = System.Security.Claims.ClaimTypes.Role;
    public const string Permissions = "permisos";
    public const string Name = System.Security.Claims.ClaimTypes.Name;
    public const string NameIdentifier = System.Security.Claims.ClaimTypes.NameIdentifier;
}
