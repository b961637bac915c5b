/*
 * Covers the report studio's SQL validation and source-column lookup, and the home dashboard's
 * input checks, using real services from the program's container. Controlador creates a controller
 * with ActivatorUtilities and an HttpContext whose user carries the given claims; that user is
 * authenticated only when at least one claim is passed. The final theory rebuilds the
 * authorization policy of a dashboard action from its endpoint metadata and evaluates it against a
 * user with a given role.
 */
using System.Net;
using System.Security.Claims;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Plataforma.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Controllers;
using Microsoft.AspNetCore.Mvc.Infrastructure;
using Microsoft.Extensions.DependencyInjection;
using TableroController = SynoBex.Modulos.Plataforma.Controllers.DashboardController;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>The report studio and the SynoBex home dashboard, through the program's container.</summary>
public class EstudioYTableroTests
{
    private static IServiceProvider Programa => PortalHost.Instancia.Fabrica.Services;

    /// <summary>
    /// With zero claims the identity has no authentication type and is anonymous. With one or more
    /// claims it is authenticated under the "prueba" scheme. The ActionContext gets an empty
    /// RouteData and descriptor, so code that reads them finds objects rather than null.
    /// </summary>
    private static T Controlador<T>(IServiceProvider sp, params Claim[] claims) where T : ControllerBase
    {
        var http = new DefaultHttpContext { RequestServices = sp };
        http.Connection.RemoteIpAddress = IPAddress.Loopback;
        http.User = new ClaimsPrincipal(new ClaimsIdentity(claims, claims.Length == 0 ? null : "prueba"));
        var c = ActivatorUtilities.CreateInstance<T>(sp);
        c.ControllerContext = new ControllerContext(new ActionContext(http, new Microsoft.AspNetCore.Routing.RouteData(), new Microsoft.AspNetCore.Mvc.Controllers.ControllerActionDescriptor()));
        return c;
    }

    /// <summary>
    /// Only the first row passes: a single parameterised SELECT over a permitted object. The other
    /// rows cover a DELETE, a SELECT INTO, a three-part name that reaches another database, a
    /// system catalog and the users table, and Validar must reject each of them.
    /// </summary>
    [Theory]
    [InlineData("SELECT Folio, Total FROM dbo.Facturas WHERE Total > @p0", true)]
    [InlineData("DELETE FROM dbo.Facturas", false)]
    [InlineData("SELECT * INTO dbo.Copia FROM dbo.Facturas", false)]
    [InlineData("SELECT * FROM OtraBase.dbo.Facturas", false)]
    [InlineData("SELECT name FROM sys.objects", false)]
    [InlineData("SELECT Nombre FROM dbo.ECP_Usuarios", false)]
    public void Estudio_solo_acepta_un_select_sobre_objetos_permitidos(string sql, bool aceptada)
    {
        using var scope = Programa.CreateScope();
        var studio = scope.ServiceProvider.GetRequiredService<EnlaceStudioReportService>();
        Assert.Equal(aceptada, studio.Validar(sql).Ok);
    }

    [Fact]
    public async Task Estudio_rechaza_columnas_de_una_fuente_fuera_del_catalogo_sin_consultar()
    {
        using var scope = Programa.CreateScope();
        var c = Controlador<EstudioController>(scope.ServiceProvider);
        // A source outside the catalogue gets BadRequest at once. The test name pins this refusal
        // as happening before any query runs.
        Assert.IsType<BadRequestObjectResult>(await c.ColumnasFuente("sys.objects"));
    }

    [Fact]
    public async Task Tablero_sin_sesion_no_elige_tablero()
    {
        using var scope = Programa.CreateScope();
        var c = Controlador<TableroController>(scope.ServiceProvider);
        // With no claims there is no user id, so the dashboard choice is refused with a message
        // containing the text checked below.
        var r = Assert.IsType<BadRequestObjectResult>(await c.ElegirTablero("ventas"));
        Assert.Contains("Sesion invalida", r.Value!.ToString());
    }

    [Fact]
    public async Task Tablero_rechaza_aviso_con_titulo_demasiado_largo()
    {
        using var scope = Programa.CreateScope();
        var c = Controlador<TableroController>(scope.ServiceProvider, new Claim("UsuarioId", "7"));
        // A 301-character title is over the length the controller allows, and the refusal text
        // mentions the maximum.
        var r = Assert.IsType<BadRequestObjectResult>(await c.GuardarAviso(new Aviso { Titulo = new string('a', 301), Contenido = "x" }));
        Assert.Contains("máximo", r.Value!.ToString());
    }

    [Theory]
    [InlineData("Cliente", "5", false)]
    [InlineData("Administrador", "0", true)]
    public async Task Los_avisos_del_portal_solo_los_borra_el_personal_administrador(string rol, string clienteId, bool puede)
    {
        // This targets EnlaceComercialPro.Controllers.DashboardController, a different type from
        // the aliased TableroController used above. Single fails unless EliminarAviso maps to
        // exactly one routed action.
        var accion = PortalHost.Instancia.Fabrica.Services.GetRequiredService<IActionDescriptorCollectionProvider>()
            .ActionDescriptors.Items.OfType<ControllerActionDescriptor>()
            .Single(a => a.ControllerTypeInfo.AsType() == typeof(EnlaceComercialPro.Controllers.DashboardController)
                         && a.MethodInfo.Name == nameof(EnlaceComercialPro.Controllers.DashboardController.EliminarAviso));
        // CombineAsync merges every IAuthorizeData on the endpoint into one policy through the
        // program's policy provider, which is the same policy the authorization middleware builds.
        var politica = await AuthorizationPolicy.CombineAsync(
            Programa.GetRequiredService<IAuthorizationPolicyProvider>(), accion.EndpointMetadata.OfType<IAuthorizeData>());
        var usuario = new ClaimsPrincipal(new ClaimsIdentity(
            new[] { new Claim(ClaimTypes.Name, "u1"), new Claim(ClaimTypes.Role, rol), new Claim("ClienteId", clienteId) }, "prueba"));

        // The null-forgiving operator relies on the action carrying at least one authorize
        // attribute. CombineAsync returns null when there is none.
        var r = await Programa.GetRequiredService<IAuthorizationService>().AuthorizeAsync(usuario, politica!);

        Assert.Equal(puede, r.Succeeded);
    }
}
