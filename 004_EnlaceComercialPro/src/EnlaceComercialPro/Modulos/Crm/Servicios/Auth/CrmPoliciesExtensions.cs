/*
 * Registers the CRM authorization policies. Every policy requires an authenticated user plus an
 * assertion built from two helpers: a role match on the principal, or a permission name found in
 * the comma-separated "Permisos" claim. A policy passes if either side matches, except
 * EditarTodos, which accepts roles only, and the help desk and system policies, which take roles
 * (the help desk's read and write also a user with no role claim at all). Controllers refer to
 * policies by the CrmPolicies constants, so AddCrmPolicies must be called at startup for those
 * names to resolve.
 */
using System.Security.Claims;
using Microsoft.AspNetCore.Authorization;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Auth;

/// <summary>
/// Registro de las políticas de autorización del Quick CRM.
///
/// Cada policy exige usuario autenticado y, además, alguno de los roles CRM
/// o un permiso presente en el claim de permisos (lista separada por comas).
/// </summary>
internal static class CrmPoliciesExtensions
{
    /// <summary>Registra todas las policies del Quick CRM.</summary>
    public static IServiceCollection AddCrmPolicies(this IServiceCollection services)
    {
        // Several policies share an identical assertion while keeping distinct names: Read and
        // Write, Adjuntar and AdministrarCierresComerciales, and VerAuditoria and
        // ConfigurarGoogle. Role lists differ between them: BorrarAdjunto omits Desarrollador,
        // EditarTodos swaps it for CrmAdmin, and VerPostVenta accepts any of three permissions.
        services.AddAuthorization(opt =>
        {
            // Lectura — roles CRM o permiso del módulo CRM
            opt.AddPolicy(CrmPolicies.Read, p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    RolInList(ctx.User, CrmRoles.Manager, CrmRoles.Admin, CrmRoles.Desarrollador)
                    || PermisoInList(ctx.User, CrmPermisos.ModuloCrm)));

            // Crear / Editar registros propios
            opt.AddPolicy(CrmPolicies.Write, p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    RolInList(ctx.User, CrmRoles.Manager, CrmRoles.Admin, CrmRoles.Desarrollador)
                    || PermisoInList(ctx.User, CrmPermisos.ModuloCrm)));

            // Editar TODOS los registros (sin filtro de dueño) — solo por rol
            opt.AddPolicy(CrmPolicies.EditarTodos, p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    RolInList(ctx.User, CrmRoles.Manager, CrmRoles.Admin, CrmRoles.CrmAdmin)));

            // Administrar cierres comerciales exitosos y sus snapshots.
            opt.AddPolicy(CrmPolicies.AdministrarCierresComerciales, p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    RolInList(ctx.User, CrmRoles.Manager, CrmRoles.Admin, CrmRoles.Desarrollador)
                    || PermisoInList(ctx.User, CrmPermisos.ModuloPostVenta)));

            // Adjuntar archivos
            opt.AddPolicy(CrmPolicies.Adjuntar, p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    RolInList(ctx.User, CrmRoles.Manager, CrmRoles.Admin, CrmRoles.Desarrollador)
                    || PermisoInList(ctx.User, CrmPermisos.ModuloPostVenta)));

            // Borrar adjuntos
            opt.AddPolicy(CrmPolicies.BorrarAdjunto, p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    RolInList(ctx.User, CrmRoles.Manager, CrmRoles.Admin)
                    || PermisoInList(ctx.User, CrmPermisos.Documentos)));

            // Ver auditoría
            opt.AddPolicy(CrmPolicies.VerAuditoria, p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    RolInList(ctx.User, CrmRoles.Manager, CrmRoles.Admin, CrmRoles.Desarrollador)
                    || PermisoInList(ctx.User, CrmPermisos.Administracion)));

            // Configurar Google Calendar
            opt.AddPolicy(CrmPolicies.ConfigurarGoogle, p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    RolInList(ctx.User, CrmRoles.Manager, CrmRoles.Admin, CrmRoles.Desarrollador)
                    || PermisoInList(ctx.User, CrmPermisos.Administracion)));

            // Ver configuración (read + write settings)
            opt.AddPolicy(CrmPolicies.VerConfiguracion, p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    RolInList(ctx.User, CrmRoles.Manager, CrmRoles.Admin, CrmRoles.Desarrollador)
                    || PermisoInList(ctx.User, CrmPermisos.Configuracion)));

            // Post Venta: roles CRM o cualquiera de los permisos de Post Venta,
            // del módulo CRM o de administración.
            opt.AddPolicy(CrmPolicies.VerPostVenta, p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    RolInList(ctx.User, CrmRoles.Manager, CrmRoles.Admin, CrmRoles.Desarrollador)
                    || PermisoInList(ctx.User, CrmPermisos.ModuloPostVenta)
                    || PermisoInList(ctx.User, CrmPermisos.ModuloCrm)
                    || PermisoInList(ctx.User, CrmPermisos.Administracion)));

            // Lectura HelpDesk: todos los roles CRM + usuarios sin rol Crm.* (compat legacy).
            opt.AddPolicy(CrmPolicies.HelpDeskRead, p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    RolInList(ctx.User, "Admin", "SuperAdmin", "Gerente", "Soporte", "Vendedor")
                    || NoTieneRol(ctx.User)));

            // Escritura HelpDesk: Soporte y superiores (Crear/Editar tickets).
            opt.AddPolicy(CrmPolicies.HelpDeskWrite, p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    RolInList(ctx.User, "Admin", "SuperAdmin", "Gerente", "Soporte")
                    || NoTieneRol(ctx.User)));

            // Administración HelpDesk (ajustes priority/status, perfiles, promociones): Admin/Gerente.
            opt.AddPolicy(CrmPolicies.HelpDeskAdmin, p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    RolInList(ctx.User, "Admin", "SuperAdmin", "Gerente")));

            // Sistema/Admin: identidad, permisos, tienda, empresa, usuarios. Solo Admin/SuperAdmin.
            opt.AddPolicy(CrmPolicies.SistemaAdmin, p => p
                .RequireAuthenticatedUser()
                .RequireAssertion(ctx =>
                    RolInList(ctx.User, "Admin", "SuperAdmin")));

            // Policies the controllers name with no rule of their own take the rule of VerConfiguracion, of Read
            // and of the help desk's read and write.
            opt.AddPolicy(CrmPolicies.ConfiguracionRead, opt.GetPolicy(CrmPolicies.VerConfiguracion)!);
            opt.AddPolicy(CrmPolicies.ClientesLorlerel, opt.GetPolicy(CrmPolicies.Read)!);
            opt.AddPolicy(CrmPolicies.LicenciasRead, opt.GetPolicy(CrmPolicies.HelpDeskRead)!);
            opt.AddPolicy(CrmPolicies.LicenciasWrite, opt.GetPolicy(CrmPolicies.HelpDeskWrite)!);
        });

        // Returning the collection lets this call be chained with other service registrations.
        return services;
    }

    /// <summary>
    /// Stops at the first role the principal is in; with no roles passed it returns false. IsInRole
    /// checks the identity's role claims, so names must match those claims exactly.
    /// </summary>
    private static bool RolInList(ClaimsPrincipal user, params string[] roles)
    {
        foreach (var rol in roles)
        {
            if (user.IsInRole(rol)) return true;
        }
        return false;
    }

    /// <summary>True si el usuario no tiene ningún claim de rol — modo legacy.</summary>
    private static bool NoTieneRol(ClaimsPrincipal user) => !user.FindAll(ClaimTypes.Role).Any();

    /// <summary>
    /// Only the first "Permisos" claim is read, so permissions held in a second claim of that type
    /// are ignored.
    /// </summary>
    private static bool PermisoInList(ClaimsPrincipal user, string permission)
    {
        var permisos = user.FindFirst("Permisos")?.Value ?? "";
        // A missing or blank claim denies the permission before any split.
        if (string.IsNullOrWhiteSpace(permisos)) return false;
        // Entries are split on commas, with blanks dropped and whitespace trimmed, then matched
        // exactly and case-sensitively. A claim of "A, B ,,C" yields A, B and C, so "B" passes but
        // "b" does not.
        return permisos
            .Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries)
            .Contains(permission);
    }
}
