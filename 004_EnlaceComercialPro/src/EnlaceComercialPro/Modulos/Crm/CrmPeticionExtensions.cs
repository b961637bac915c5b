/*
 * Who is asking and for which company, as the CRM controllers (Booking, Contratos, Empresas, Pipeline,
 * Plantillas, Webhooks) read it from the request; written from their callers. The supervisor test is the
 * CRM manager roles plus the portal roles RequiresPermissionAttribute lets through.
 */
using System.Security.Claims;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using EnlaceComercialPro.Services.Crm;
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Modulos.Crm;

public static class CrmPeticionExtensions
{
    public static string GetUserName(this ClaimsPrincipal u) => u?.Identity?.Name ?? "";

    /// <summary>The owner scope the company lists take: null for an administrator (every company), else the user's name.</summary>
    public static string? Rol(this ClaimsPrincipal u) => u.IsInRole("Administrador") ? null : (u.Identity?.Name ?? "Sistema");

    /// <summary>Sees and manages every user's records, not only their own.</summary>
    public static bool EsSupervisor(this ClaimsPrincipal u)
        => u is not null && (u.EsGerenteCrm() || u.IsInRole("Administrador") || u.IsInRole("Super Administrador") || u.IsInRole("Supervisor"));

    /// <summary>Writing needs the permission itself (in the permissions claim) unless the user is a supervisor.</summary>
    public static bool RequirePermissionForWrite(this ClaimsPrincipal u, string permiso) => u.TienePermiso(permiso);

    /// <summary>The permission is in the user's permissions claim, or the user is a supervisor (as RequiresPermissionAttribute lets them through).</summary>
    public static bool TienePermiso(this ClaimsPrincipal u, string permiso)
    {
        if (u?.Identity?.IsAuthenticated != true) return false;
        if (u.EsSupervisor()) return true;
        var permisos = u.FindFirst(EnlaceComercialPro.Services.ClaimTypes.Permissions)?.Value ?? "";
        return permisos.Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries).Contains(permiso);
    }

    /// <summary>An administrator, or a user holding the permission.</summary>
    public static bool CheckAdminOrPermiso(this ClaimsPrincipal u, string permiso)
        => u is not null && (u.IsInRole("Admin") || u.IsInRole("Administrador") || u.TienePermiso(permiso));

    /// <summary>The owner scope of the quotes: null with the view-all permission, else the user's name (the owner PuedeVerAsync compares).</summary>
    public static string? DataScopeUser(this ClaimsPrincipal u)
        => u.TienePermiso("CRM.Cotizaciones_VerTodas") ? null : (u?.Identity?.Name ?? "SISTEMA");

    /// <summary>The company a public page works for: the request's active company.</summary>
    public static string? GetEmpresaPublica(this HttpContext ctx) => ctx.EmpresaActivaCrm();

    /// <summary>The public base URL links point at (PublicUrlHelper's rules).</summary>
    public static string? GetPublicBaseUrl(this HttpRequest req, Microsoft.Extensions.Configuration.IConfiguration cfg)
        => EnlaceComercialPro.Services.PublicUrlHelper.ResolveBaseUrl(req, cfg);

    /// <summary>The company the request works for, stamped on the records it creates.</summary>
    public static string? GetAppId(this HttpContext ctx) => ctx.EmpresaActivaCrm();

    public static string? EmpresaActivaProducto(this HttpContext ctx) => ctx.EmpresaActivaCrm();

    /// <summary>Manages all after-sales records (contracts and their catalogues), not only their own.</summary>
    public static bool EsGestor(this ClaimsPrincipal u) => u.VeTodoPostVenta();

    /// <summary>The client company belongs to the company the request works for.</summary>
    public static Task<bool> PuedeAccederClienteAsync(this HttpContext ctx, int idEmpresa) => ctx.EmpresaCrmEnEmpresaActivaAsync(idEmpresa);

    /// <summary>The company the pipeline works in: its lists filter on it and new leads are sealed with it.</summary>
    public static string? EmpresaActual(this HttpContext ctx) => ctx.EmpresaActivaCrm();

    public static string? IdProyecto(this HttpContext ctx) => ctx.EmpresaActivaCrm();

    /// <summary>The lead is seen in the active company, by the same rule the pipeline list filters with (no company: every lead).</summary>
    public static async Task<bool> PerteneceAlContextoActualAsync(this HttpContext ctx, int idProspecto)
    {
        var emp = ctx.EmpresaActivaCrm();
        if (emp is null) return true;
        if (ctx.RequestServices?.GetService(typeof(ICrmDbContext)) is not ICrmDbContext db) return false;
        using var cn = db.OpenConnection();
        return await cn.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM dbo.ECRMP_Prospectos WHERE Id = @id AND ISNULL(EmpresaOrigen,'') = @emp COLLATE Latin1_General_CI_AI",
            new { id = idProspecto, emp }) > 0;
    }
}

public static class CrmUsuarioScopeExtensions
{
    /// <summary>The owner scope of the global search: null for a supervisor (everyone's records), else the user's name.</summary>
    public static string? ObtenerIdUsuarioActual(this ClaimsPrincipal u) => u.EsSupervisor() ? null : (u.Identity?.Name ?? "");

    /// <summary>The scope of the sales-order search: null for an administrator, else the user's name.</summary>
    public static string? ObtenerRolUsuarioActual(this ClaimsPrincipal u) => u.Rol();

    /// <summary>Sees the managers' reports (trends, anomalies, snapshots): the CRM manager roles.</summary>
    public static bool EsGerencia(this ClaimsPrincipal u) => u.EsGerenteCrm();

    /// <summary>The owner scope the reports take: null for a CRM manager (everything), else the user's owner key.</summary>
    public static string? AuditoriaUsuario(this ClaimsPrincipal u) => u.FiltroDuenoCrm();
}
