/*
 * Permission tokens and claim checks ExpedientesAppTrabajadorController uses. The app token is the
 * one its RequiresPermission attribute names; the tokens of the see/edit/records permissions are
 * not in the source: they stay "" and so never grant anything. An app administrator holds one of
 * the administrator roles (Roles).
 */
using System.Security.Claims;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

internal static partial class Permisos
{
    internal const string AppTrabajador = "Empleados.AppTrabajador";
    internal const string PermisoVer = "";
    internal const string PermisoEditar = "";
    internal const string Empleados = "";
}

internal static class PermisosAppClaims
{
    internal static bool TienePermisoFuncion(this ClaimsPrincipal usuario, string permiso)
        => permiso.Length > 0 && usuario.PermisosArbol().Contains(permiso);

    internal static bool EsAdministradorApp(this ClaimsPrincipal usuario)
        => (usuario.FindFirst(EnlaceComercialPro.Services.ClaimTypes.Role)?.Value ?? "") is Roles.Admin or Roles.AdminSistema or Roles.AdminEmpresa;
}
