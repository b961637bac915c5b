using System.Security.Claims;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Auth;

// Written from HelpDeskOwnershipFilter and HelpDeskController: who the user is, whether support staff
// (the roles of the Crm.HelpDeskWrite policy) and the per-user filter (soloDe) the repository takes.
public static class HelpDeskUsuarioExtensions
{
    public static string? NombreUsuario(this ClaimsPrincipal u) => u.Identity?.Name;

    public static string? Id(this ClaimsPrincipal u) => u.Identity?.Name;

    public static bool EsSoporte(this ClaimsPrincipal u)
        => u.IsInRole("Soporte") || u.IsInRole("Admin") || u.IsInRole("SuperAdmin") || u.IsInRole("Gerente");

    public static string? DebeCambiarPassword(this ClaimsPrincipal u) => u.EsSoporte() ? null : u.Identity?.Name;

    public static string? RutSesion(this ClaimsPrincipal u) => u.EsSoporte() ? null : u.Identity?.Name;

    // A ticket is reachable when the help-desk repository knows it.
    public static async Task<bool> PuedeAccederTicketAsync(this HttpContext ctx, int idTicket)
    {
        var repo = ctx.RequestServices.GetService<IHelpDeskRepository>();
        return repo != null && await repo.DuenoDeAsync(idTicket) != null;
    }

    public static Task<bool> ValidarVinculoProspectoAsync(this HttpContext ctx, int idProspecto)
        => ctx.ProspectoEnEmpresaActivaAsync(idProspecto);
}
