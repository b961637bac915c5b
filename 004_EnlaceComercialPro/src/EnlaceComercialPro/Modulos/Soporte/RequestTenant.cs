// Written from its callers (LicenciasController): who asks and for which company, by the rules the CRM already
// has (CrmPeticionExtensions, CrmTenantScope); the company check is the licence list's own origin filter.
using System.Security.Claims;
using Dapper;
using EnlaceComercialPro.Modulos.Crm;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using EnlaceComercialPro.Services.Crm;
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Modulos.Soporte;

public static class RequestTenant
{
    /// <summary>null when the user sees every company's records, else the user whose records they are limited to.</summary>
    public static string? UsuarioSoloMios(ClaimsPrincipal u) => u.Rol();

    public static bool EsAdmin(ClaimsPrincipal u) => UsuarioSoloMios(u) is null;

    public static string UsuarioActual(ClaimsPrincipal u) => u.GetUserName();

    public static string? EmpresaEfectiva(HttpContext ctx) => ctx.EmpresaActivaCrm();

    /// <summary>The CRM company is seen from the request's company (no company: every one), as the licence list filters.</summary>
    public static async Task<bool> SolicitudTocaEmpresaAsync(HttpContext ctx, int idEmpresa)
    {
        var emp = EmpresaEfectiva(ctx);
        if (emp is null) return true;
        if (ctx.RequestServices?.GetService(typeof(ICrmDbContext)) is not ICrmDbContext db) return false;
        using var cn = db.OpenConnection();
        return await cn.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM ECRMP_Prospectos WHERE IdEmpresaConvertida = @id AND Origen = @emp",
            new { id = idEmpresa, emp }) > 0;
    }
}
