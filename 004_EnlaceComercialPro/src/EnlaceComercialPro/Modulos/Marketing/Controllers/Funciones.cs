/*
 * What the landing-page controller asks of the signed-in user and the request, written from its
 * callers: the function that guards the writes (the permission the controller's filter names), the
 * same role-or-permission rule RequiresPermissionAttribute applies, and the active company.
 */
using System.Security.Claims;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Marketing.Controllers;

public static class Funciones
{
    public const string CRM_CONFIG_LANDINGS = "CrmConfiguracion.Landings";
}

public static class FuncionesUsuario
{
    public static bool TieneFuncion(this ClaimsPrincipal user, string funcion)
        => EnlaceComercialPro.Modulos.Compras.PermisoHelper.Tiene(user, funcion);

    public static string? NivelActual(this HttpContext ctx)
        => ctx.RequestServices.GetService<ICompanyContext>()?.EmpresaActual;
}
