using System.Security.Claims;

namespace EnlaceComercialPro.Modulos.Compras;

/// <summary>
/// El mismo criterio que RequiresPermission: los roles de administracion pasan; los demas
/// necesitan el permiso en la lista separada por comas de su claim de permisos.
/// </summary>
public static class PermisoHelper
{
    private static readonly string[] RolesAdmin = { "Administrador", "Super Administrador", "Supervisor" };

    public static bool Tiene(ClaimsPrincipal? user, string permiso)
    {
        if (user?.Identity?.IsAuthenticated != true) return false;
        var rol = user.FindFirst(EnlaceComercialPro.Services.ClaimTypes.Role)?.Value ?? "";
        if (RolesAdmin.Contains(rol, StringComparer.OrdinalIgnoreCase)) return true;
        var permisos = (user.FindFirst(EnlaceComercialPro.Services.ClaimTypes.Permissions)?.Value ?? "")
            .Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);
        return permisos.Contains(permiso);
    }
}
