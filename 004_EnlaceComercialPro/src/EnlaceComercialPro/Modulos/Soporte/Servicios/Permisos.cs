/*
 * The per-action permission check SlaCalendarioController makes (written from its callers), by the
 * rule of RequiresPermissionAttribute: an administrative role passes, otherwise the comma-separated
 * permissions claim must hold the permission. Saving CRM settings takes the CRM's configuration
 * permission ("Configuracion", as the CRM policies read it).
 */
using System.Security.Claims;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios;

public static class Permisos
{
    public const string CrmConfiguracionGuardar = "Configuracion";

    public static bool Tiene(ClaimsPrincipal? user, string permiso)
    {
        if (user?.Identity?.IsAuthenticated != true) return false;
        var rol = user.FindFirst(EnlaceComercialPro.Services.ClaimTypes.Role)?.Value ?? "";
        if (rol.Equals("Administrador", StringComparison.OrdinalIgnoreCase)
            || rol.Equals("Super Administrador", StringComparison.OrdinalIgnoreCase)
            || rol.Equals("Supervisor", StringComparison.OrdinalIgnoreCase))
            return true;
        return (user.FindFirst(EnlaceComercialPro.Services.ClaimTypes.Permissions)?.Value ?? "")
            .Split(',', StringSplitOptions.TrimEntries | StringSplitOptions.RemoveEmptyEntries)
            .Contains(permiso);
    }
}
