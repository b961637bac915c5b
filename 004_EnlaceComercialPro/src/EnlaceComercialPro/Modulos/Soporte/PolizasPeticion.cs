// Written from its caller (PolizasController): the manager role group, the prospect and contact look-ups of
// the policy mail and its public base URL, over the CRM's own rules and tables.
using System.Data;
using System.Security.Claims;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Soporte;

public static class Roles
{
    /// <summary>The CRM manager roles (EsGerenteCrm).</summary>
    public const string Gerencial = "Gerencial";
}

public static class PolizasPeticionExtensions
{
    public static bool TieneRol(this ClaimsPrincipal u, string rol) => rol == Roles.Gerencial ? u.EsGerenteCrm() : u.IsInRole(rol);

    /// <summary>The most recent lead converted into the company, as the licence list reads a company's origin.</summary>
    public static Task<int?> ObtenerIdProspectoPorEmpresaAsync(this IDbConnection cn, int idEmpresa)
        => cn.ExecuteScalarAsync<int?>(
            "SELECT TOP 1 p3.IdProspecto FROM ECRMP_Prospectos p3 WHERE p3.IdEmpresaConvertida = @id ORDER BY p3.FechaCreacion DESC",
            new { id = idEmpresa });

    /// <summary>The mail addresses of the company's contacts.</summary>
    public static Task<IEnumerable<string>> ListarContactosEmpresaTicketAsync(this IDbConnection cn, int idEmpresa)
        => cn.QueryAsync<string>("SELECT c.Email FROM ECRMP_Contactos c WHERE c.IdEmpresa = @idEmpresa", new { idEmpresa });

    public static string ObtenerBaseUrlPublica(this HttpRequest req, IConfiguration cfg)
        => EnlaceComercialPro.Services.PublicUrlHelper.ResolveBaseUrl(req, cfg);
}
