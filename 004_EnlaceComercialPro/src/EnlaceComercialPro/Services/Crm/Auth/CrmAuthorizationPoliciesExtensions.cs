using Microsoft.AspNetCore.Authorization;
using System.Security.Claims;

namespace EnlaceComercialPro.Services.Crm.Auth;

/// <summary>
/// Políticas de autorización del CRM.
/// El principio de diseño es <b>"menos rol = menos permiso"</b>: un usuario sin rol
/// específico cae en la política base y se le ocultan/forbiddean los módulos de mayor
/// criticidad (ajustes de empresa, promociones, usuarios). La idea no es duplicar
/// la matriz de permisos por acción (CrmConfiguracionesController.ValidarPermiso se
/// encarga de eso en runtime contra BD) sino segmentar a nivel de endpoint:
///
/// <list type="bullet">
///   <item><b>Crm.HelpDeskRead</b>: supervisor o vendedor ven Help Desk (incidencias).</item>
///   <item><b>Crm.HelpDeskWrite</b>: crean/editan tickets.</item>
///   <item><b>Crm.HelpDeskAdmin</b>: modificar ajustes/perfiles/promociones — solo Admin/Gerente.</item>
///   <item><b>Crm.Read / Crm.Write</b>: alias de lectura/escritura de datos comerciales (clientes,
///     cotizaciones, pedidos). Un Vendedor los tiene; un Soporte sin contexto comercial no.</item>
///   <item><b>Crm.SistemaAdmin</b>: gestión de usuarios, ajustes globales y políticas de seguridad
///     (superficie más peligrosa). Solo Admin.</item>
/// </list>
///
/// Si un usuario NO tiene ningún rol Crm.* asociado (modo legacy de cuentas previas al
/// rol-based-access) la política lo admite igual para no romper instalaciones existentes —
/// la matriz de permisos en BD sigue decidiendo lo fino por acción.
/// </summary>
public static class CrmAuthorizationPoliciesExtensions
{
    public static IServiceCollection AddCrmAuthorizationPolicies(this IServiceCollection services)
    {
        services.AddAuthorization(opt =>
        {
            // Lectura HelpDesk: todos los roles CRM + usuarios sin rol Crm.* (compat legacy).
            opt.AddPolicy("Crm.HelpDeskRead", p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    HasAnyRole(ctx.User, "Admin", "SuperAdmin", "Gerente", "Soporte", "Vendedor")
                    || NoTieneRol(ctx.User)));

            // Escritura HelpDesk: Soporte y superiores (Crear/Editar tickets).
            opt.AddPolicy("Crm.HelpDeskWrite", p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    HasAnyRole(ctx.User, "Admin", "SuperAdmin", "Gerente", "Soporte")
                    || NoTieneRol(ctx.User)));

            // Administración HelpDesk (ajustes priority/status, perfiles, promociones): Admin/Gerente.
            opt.AddPolicy("Crm.HelpDeskAdmin", p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    HasAnyRole(ctx.User, "Admin", "SuperAdmin", "Gerente")));

            // Datos comerciales. Lectura: Vendedor también; sin rol Crm.* también (legacy).
            opt.AddPolicy("Crm.Read", p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    HasAnyRole(ctx.User, "Admin", "SuperAdmin", "Gerente", "Vendedor")
                    || NoTieneRol(ctx.User)));

            opt.AddPolicy("Crm.Write", p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    HasAnyRole(ctx.User, "Admin", "SuperAdmin", "Gerente", "Vendedor")
                    || NoTieneRol(ctx.User)));

            // Sistema/Admin: identidad, permisos, tienda, empresa, usuarios. Solo Admin/SuperAdmin.
            opt.AddPolicy("Crm.SistemaAdmin", p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    HasAnyRole(ctx.User, "Admin", "SuperAdmin")));
        });

        return services;
    }

    private static bool HasAnyRole(ClaimsPrincipal user, params string[] roles)
    {
        foreach (var r in roles)
            if (user.IsInRole(r)) return true;
        return false;
    }

    /// <summary>True si el usuario no tiene ningún claim de rol — modo legacy.</summary>
    private static bool NoTieneRol(ClaimsPrincipal user)
    {
        foreach (var claim in user.FindAll(ClaimTypes.Role))
            return false;
        return true;
    }
}
