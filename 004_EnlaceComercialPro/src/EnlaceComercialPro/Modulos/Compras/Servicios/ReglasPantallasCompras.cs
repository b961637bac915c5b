/*
 * Role checks for the purchasing screens: EsRolExterno compares only the first claim whose type
 * contains "role" with the external-role list, so a user with several roles is judged by that one;
 * EsMando passes if the user is in any of four roles.
 */
using System.Security.Claims;

namespace EnlaceComercialPro.Modulos.Compras.Servicios;

public static class ReglasPantallasCompras
{
    public static readonly string[] RolesExternos = ["RolExternoAuditoras", "RolExternoJalrivelGlss",
        "RolExternoTransporte", "RolExternoFixter"];

    public static bool EsRolExterno(ClaimsPrincipal usuario)
    {
        var rol = usuario.Claims.FirstOrDefault(c => c.Type.Contains("role"))?.Value ?? "";
        return RolesExternos.Contains(rol);
    }

    /// <summary>Tier mando para edición/gestión de catálogo de compras.</summary>
    public static bool EsMando(ClaimsPrincipal usuario)
        => usuario.IsInRole("SuperUsuario") || usuario.IsInRole("Admin")
        || usuario.IsInRole("JalrivelMgm") || usuario.IsInRole("JalrivelSec");
}
