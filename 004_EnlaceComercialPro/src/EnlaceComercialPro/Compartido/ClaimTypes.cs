/*
 * Names of the session claims the filters read; the values are the ones the sign-in code issues
 * (RevalidacionSesion: "rol", "permisos"). Written from its callers.
 */
namespace EnlaceComercialPro.Services;

public static class ClaimTypes
{
    public const string Role = "rol";
    public const string Permissions = "permisos";
}
