/*
 * Maps a public system-status query and an admin-only disconnect, both delegating to
 * SistemaEstadoServicio and turning its result into an HTTP response.
 */
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Authorization;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Plataforma;

public static class SistemaEndpoints
{
    public static void MapSistemaEndpoints(this WebApplication app)
    {
        app.MapGet("/api/sistema/estado", async (HttpContext context, SistemaEstadoServicio sistema) =>
            Results.Ok(await sistema.EstadoAsync(context))).AllowAnonymous();

        // The role list is built with nameof, so it always matches the RoleType member names.
        app.MapPost("/api/sistema/desconectar", [Authorize(Roles = $"{nameof(RoleType.Admin)},{nameof(RoleType.SuperAdmin)},{nameof(RoleType.Administrador)}")]
        async (Dictionary<string, string>? request, IConfiguration config, HttpContext http, SistemaEstadoServicio sistema) =>
        {
            var desconexion = await sistema.DesconectarAsync(http);
            // A 200 becomes Ok, and a 409 keeps its code as JSON; every other status becomes 400,
            // with the body included only when the service returned one.
            return desconexion.Estado switch
            {
                200 => Results.Ok(desconexion.Cuerpo),
                409 => Results.Json(desconexion.Cuerpo, statusCode: 409),
                _ => desconexion.Cuerpo == null
                    ? Results.BadRequest()
                    : Results.BadRequest(desconexion.Cuerpo)
            };
        });
    }
}
