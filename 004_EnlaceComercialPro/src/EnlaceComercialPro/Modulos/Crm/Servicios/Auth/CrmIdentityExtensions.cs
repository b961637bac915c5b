using System.Security.Claims;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Auth;

/// <summary>
/// Helpers de identidad para queries del Quick CRM.
/// </summary>
public static class CrmIdentityExtensions
{
    /// <summary>Nombre del usuario logueado, usado como dueño en crm.AsignadoA.</summary>
    public static string CrmUsuario(this ClaimsPrincipal u) => u?.Identity?.Name ?? "anonymous";

    /// <summary>True si tiene alguno de los roles de gerencia CRM — puede ver TODOS los registros.</summary>
    public static bool EsGerenteCrm(this ClaimsPrincipal u)
        => u is not null
           && (u.IsInRole(CrmRoles.Manager)
               || u.IsInRole(CrmRoles.Admin)
               || u.IsInRole(CrmRoles.Desarrollador)
               || u.IsInRole(CrmRoles.CrmAdmin)
               || u.IsInRole(CrmRoles.Gerente));

    /// <summary>
    /// Filtro de dueño para <c>crm.Prospectos.AsignadoA</c>: null para los
    /// roles de gerencia (ven todo); para el resto, su apellido.
    /// </summary>
    public static string? FiltroDuenoCrm(this ClaimsPrincipal u)
        => u.EsGerenteCrm()
           ? null // gerentes, admin y desarrolladores ven todo
           : u.ApellidoCrm();   // resto → filtra por su apellido

    /// <summary>
    /// True si el usuario gestiona todo Post Venta: roles de gerencia CRM o
    /// el rol de gerente comercial.
    /// </summary>
    public static bool VeTodoPostVenta(this ClaimsPrincipal u)
        => u.EsGerenteCrm() || (u is not null && u.IsInRole(CrmRoles.GerenteComercial));

    /// <summary>
    /// Filtro de dueño (→ crm.Prospectos.AsignadoA) para el listado de Post
    /// Venta: roles de gerencia y gerente comercial → null (ven todo); resto → su apellido.
    /// </summary>
    public static string? FiltroDuenoPostVenta(this ClaimsPrincipal u)
        => u.VeTodoPostVenta() ? null : u.ApellidoCrm();

    /// <summary>Apellido del usuario (claim Surname): el filtro de dueño de quien no es gerente.</summary>
    public static string? ApellidoCrm(this ClaimsPrincipal u) => u?.FindFirst(ClaimTypes.Surname)?.Value;
}
