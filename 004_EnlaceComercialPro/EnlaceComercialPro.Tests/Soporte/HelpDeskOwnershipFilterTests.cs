/*
 * Tests the action filter that limits a ticket route to the people tied to that ticket. Filtrar
 * builds a principal with a name and roles, puts the id into the route data, and has a Grabadora
 * repository answer DuenoDeAsync with an owner pair or null. It then runs OnActionExecutionAsync
 * with a next delegate that only sets a flag. Siguio tells whether the action was allowed to run,
 * and Resultado holds whatever the filter short-circuited with.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Auth;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Abstractions;
using Microsoft.AspNetCore.Mvc.Filters;
using Microsoft.AspNetCore.Routing;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Soporte;

public class HelpDeskOwnershipFilterTests
{
    private static async Task<(IActionResult? Resultado, bool Siguio)> Filtrar(object? id, (string, string)? dueno, string usuario, params string[] roles)
    {
        var (repo, r) = Grabadora.Crear<IHelpDeskRepository>();
        // The cast gives the conditional a nullable tuple type, so null can be one of its
        // branches.
        r.Respuestas["DuenoDeAsync"] = dueno is { } d ? ((string PermisoTipo, string PermisoOrigen)?)(d.Item1, d.Item2) : null;
        var sp = new ServiceCollection().AddSingleton(repo).BuildServiceProvider();
        var user = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(ClaimTypes.Name, usuario) }.Concat(roles.Select(x => new Claim(ClaimTypes.Role, x))), "prueba"));
        var ruta = new RouteData();
        if (id != null) ruta.Values["id"] = id;
        var accion = new ActionContext(new DefaultHttpContext { User = user, RequestServices = sp }, ruta, new ActionDescriptor());
        var ctx = new ActionExecutingContext(accion, new List<IFilterMetadata>(), new Dictionary<string, object?>(), null!);
        var siguio = false;
        // The next delegate only records that it ran; the test expects the filter either to call
        // it or to set ctx.Result.
        await new HelpDeskOwnershipFilter(repo).OnActionExecutionAsync(ctx, () => { siguio = true; return Task.FromResult(new ActionExecutedContext(accion, new List<IFilterMetadata>(), null!)); });
        return (ctx.Result, siguio);
    }

    [Fact]
    public async Task El_asignado_o_quien_lo_abrio_ven_el_ticket_y_otro_usuario_recibe_404()
    {
        // Name matching ignores case: "ANA" is accepted for the owner "ana".
        Assert.True((await Filtrar("5", ("ana", "luis"), "ANA")).Siguio);
        Assert.True((await Filtrar("5", ("ana", "luis"), "luis")).Siguio);
        var ajeno = await Filtrar("5", ("ana", "luis"), "eva");
        Assert.False(ajeno.Siguio);
        Assert.IsType<NotFoundResult>(ajeno.Resultado);
    }

    [Fact]
    public async Task Soporte_pasa_sin_ser_dueno_pero_un_ticket_que_no_existe_es_404_para_todos()
    {
        Assert.True((await Filtrar("5", ("ana", "luis"), "eva", "Soporte")).Siguio);
        // A null owner answer means the ticket does not exist, and then even the Soporte role gets
        // 404.
        Assert.IsType<NotFoundResult>((await Filtrar("5", null, "eva", "Soporte")).Resultado);
    }

    [Fact]
    public async Task Sin_id_de_ticket_valido_en_la_ruta_la_peticion_pasa()
    {
        Assert.True((await Filtrar(null, null, "eva")).Siguio);
        // An id of "0" is treated the same as a missing id, so the request is let through.
        Assert.True((await Filtrar("0", null, "eva")).Siguio);
    }
}
