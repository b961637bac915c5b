/*
 * Role names, permission tokens and the claims reader ExpedientesImportarBritevexController.Puede
 * uses. The roles are the administrator roles RequiresPermissionAttribute lets through; the
 * permissions come from the program's permissions claim (comma-separated). The catalogue token is
 * not in the source: it stays "" and so never grants anything.
 */
using System.Security.Claims;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

internal static class Roles
{
    internal const string Admin = "Administrador";
    internal const string AdminSistema = "Super Administrador";
    internal const string AdminEmpresa = "Supervisor";
}

internal static partial class Permisos
{
    internal const string Catalogo = "";
}

internal static class PermisosClaims
{
    internal static HashSet<string> PermisosArbol(this ClaimsPrincipal usuario)
        => (usuario.FindFirst(EnlaceComercialPro.Services.ClaimTypes.Permissions)?.Value ?? "")
            .Split(',', StringSplitOptions.TrimEntries | StringSplitOptions.RemoveEmptyEntries)
            .ToHashSet(StringComparer.Ordinal);
}
