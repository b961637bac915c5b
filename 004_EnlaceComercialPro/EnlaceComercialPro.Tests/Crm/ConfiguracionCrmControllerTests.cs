/*
 * Checks the CRM configuration controller and service. Controlador builds a controller for a given
 * HTTP method and claims. Filtrar runs its OnActionExecuting hook the way MVC would before an
 * action, and returns whatever result the hook set, or null when the request may go on. The
 * reasons-list test captures the SQL text the service writes, and the reset test checks that
 * refusals happen before the database context is used.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Crm.Controllers;
using EnlaceComercialPro.Modulos.Crm.Servicios.Configuracion;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Configuracion;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Tests.Soporte;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Abstractions;
using Microsoft.AspNetCore.Mvc.Filters;
using Microsoft.AspNetCore.Routing;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>CRM configuration: writes need the manage permission; the CRM reset needs the administrator and a typed confirmation.</summary>
public class ConfiguracionCrmControllerTests
{
    private static ConfiguracionCrmController Controlador(string metodo, params Claim[] claims)
    {
        var http = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity(claims, "prueba")) };
        http.Request.Method = metodo;
        return new ConfiguracionCrmController(Grabadora.Crear<IConfiguracionCrmService>().Falso, Grabadora.Crear<ISoporteConfiguracionService>().Falso)
        {
            ControllerContext = new ControllerContext { HttpContext = http }
        };
    }

    private static IActionResult? Filtrar(ConfiguracionCrmController ctl)
    {
        var ctx = new ActionExecutingContext(new ActionContext(ctl.HttpContext, new RouteData(), new ActionDescriptor()),
            new List<IFilterMetadata>(), new Dictionary<string, object?>(), ctl);
        // A non-null ctx.Result after this call means the filter short-circuited the action.
        ctl.OnActionExecuting(ctx);
        return ctx.Result;
    }

    [Fact]
    public void Escrituras_ExigenPermisoDeGestion_LecturasNo()
    {
        var post = Assert.IsType<ObjectResult>(Filtrar(Controlador("POST", new Claim(ClaimTypes.Name, "ana"))));
        Assert.Equal(403, post.StatusCode);
        Assert.Null(Filtrar(Controlador("GET", new Claim(ClaimTypes.Name, "ana"))));
        Assert.Null(Filtrar(Controlador("POST", new Claim(ClaimTypes.Name, "ana"),
            new Claim(EnlaceComercialPro.Services.ClaimTypes.Permissions, "CrmConfiguracion.Gestionar"))));
    }

    [Fact]
    public async Task Motivos_ConTipo_LaCondicionSeUneAlFiltroDeActivos()
    {
        // Builds a command and a connection through Grabadora, so OpenConnection and CreateCommand
        // hand back recorded objects. The service call is expected to throw after the command text
        // is set, and only that text is returned.
        async Task<string> Sql(bool soloActivos)
        {
            var (cmd, gCmd) = Grabadora.Crear<System.Data.IDbCommand>();
            var (cn, gCn) = Grabadora.Crear<System.Data.IDbConnection>();
            var (db, gDb) = Grabadora.Crear<ICrmDbContext>();
            gCn.Respuestas["CreateCommand"] = cmd;
            gDb.Respuestas["OpenConnection"] = cn;
            await Assert.ThrowsAnyAsync<Exception>(() => new ConfiguracionCrmService(db).ListarMotivosAsync("PERDIDA", soloActivos));
            return (string)gCmd.Llamadas.First(l => l.Metodo == "set_CommandText").Args[0]!;
        }

        // With soloActivos the type condition is joined to the active filter with AND; without it,
        // the WHERE holds only the type condition.
        Assert.EndsWith(" WHERE Activo = 1 AND Tipo = @tipo;", await Sql(true));
        Assert.EndsWith(" WHERE Tipo = @tipo;", await Sql(false));
    }

    [Fact]
    public async Task ResetCrm_SoloAdministradorYConConfirmacionExacta()
    {
        var db = Grabadora.Crear<ICrmDbContext>();
        var noAdmin = Assert.IsType<ObjectResult>(await Controlador("POST", new Claim(ClaimTypes.Name, "ana"))
            .ResetCrm(new ConfiguracionCrmController.ResetCrmReq { Confirmacion = "RESET" }, db.Falso));
        Assert.Equal(403, noAdmin.StatusCode);

        var admin = Controlador("POST", new Claim(ClaimTypes.Name, "eva"), new Claim(ClaimTypes.Role, "Admin"));
        // Lowercase "reset" is refused even for an administrator, so the confirmation must match
        // exactly.
        Assert.IsType<BadRequestObjectResult>(await admin.ResetCrm(new ConfiguracionCrmController.ResetCrmReq { Confirmacion = "reset" }, db.Falso));
        // Neither refusal touched the database context.
        Assert.Empty(db.Registro.Llamadas);
    }
}
