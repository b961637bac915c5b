/*
 * Checks the purchasing screens at three levels: the permission rules in PermisoHelper, the page
 * controller's choice between its view and a forbid result, and that every Razor view the
 * controllers ask for is compiled into the portal assembly and renders. Usuario builds the
 * principals that the first two tests use. The rendering test builds a minimal web host with MVC
 * and the portal as an application part. It resolves the view engine inside a request scope and
 * renders each view into a string, using one set of view data that covers the keys the views read.
 */
using System.Reflection;
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Compras;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Abstractions;
using Microsoft.AspNetCore.Mvc.ModelBinding;
using Microsoft.AspNetCore.Mvc.Razor;
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.AspNetCore.Mvc.ViewFeatures;
using Microsoft.AspNetCore.Razor.Hosting;
using Microsoft.AspNetCore.Routing;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Compras;

public class PantallasComprasTests
{
    /// <summary>
    /// The assembly that holds PermisoHelper. The test searches its compiled Razor items and
    /// registers it as an application part, so the view engine can resolve the views it contains.
    /// </summary>
    private static readonly Assembly Portal = typeof(PermisoHelper).Assembly;

    /// <summary>
    /// Passing an authentication type ("prueba") makes the identity authenticated. The permission
    /// list goes into a single "permisos" claim exactly as given, for example "Ventas,
    /// ComprasFlujo", so the parsing of that list is what the assertions exercise.
    /// </summary>
    private static ClaimsPrincipal Usuario(string rol, string permisos) => new(new ClaimsIdentity(new[]
    {
        new Claim(ClaimTypes.Role, rol), new Claim("permisos", permisos),
    }, "prueba"));

    [Fact]
    public void LaPantalla_PideElPermisoGeneralDeCompras_SalvoALosAdministradores()
    {
        // A comma-and-space list grants the general permission. The sub-permission
        // "ComprasFlujo.Ordenes" alone does not grant it. Role "supervisor" passes the admin
        // permission with an empty list. A principal with no claims is denied.
        Assert.True(PermisoHelper.Tiene(Usuario("Compras", "Ventas, ComprasFlujo"), PermisoCatalogo.ComprasFlujo));
        Assert.False(PermisoHelper.Tiene(Usuario("Compras", "ComprasFlujo.Ordenes"), PermisoCatalogo.ComprasFlujo));
        Assert.True(PermisoHelper.Tiene(Usuario("supervisor", ""), PermisoCatalogo.ComprasFlujoAdmin));
        Assert.False(PermisoHelper.Tiene(new ClaimsPrincipal(new ClaimsIdentity()), PermisoCatalogo.ComprasFlujo));
    }

    [Fact]
    public void LaPantallaDeComprasFlujo_RegresaSuVista_ConMenuYTitulo()
    {
        var c = new EnlaceComercialPro.Modulos.Compras.Controllers.ComprasPageController
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = Usuario("Compras", "ComprasFlujo") } },
        };
        var vista = Assert.IsType<ViewResult>(c.VistaComprasFlujo());
        Assert.Equal("~/Modulos/Compras/Views/vistaComprasFlujo.cshtml", vista.ViewName);
        Assert.Equal("Solicitudes de compra", c.ViewData["TituloBase"]);

        // The controller reads User on every call, so replacing the principal on the same
        // HttpContext is enough to turn the same action into a ForbidResult.
        c.ControllerContext.HttpContext.User = Usuario("Compras", "ComprasFlujo.Ordenes");
        Assert.IsType<ForbidResult>(c.VistaComprasFlujo());
    }

    [Theory]
    [InlineData("/Modulos/Compras/Views/vistaComprasFlujo.cshtml", "Neomorphism Design System - Compras Flow")]
    [InlineData("/Modulos/Compras/Views/vistaApp.cshtml", "<h1>Recetario</h1>")]
    [InlineData("/Modulos/Compras/Views/cuentasPorPagarApp.cshtml", "APortal - Cuentas por Pagar")]
    [InlineData("/Modulos/Compras/Views/presupuestoComprasApp.cshtml", "<h1>Recetario</h1>")]
    [InlineData("/Modulos/Compras/Views/generarOrdenCompraApp.cshtml", "<h1>Recetario</h1>")]
    [InlineData("/Modulos/Compras/Views/preciosProveedorApp.cshtml", "alsatro-catalogo-table")]
    [InlineData("/Modulos/Compras/Views/catalogoPreciosApp.cshtml", "<h1>Recetario</h1>")]
    [InlineData("/Modulos/Compras/Views/recetarioApp.cshtml", "Recetario Entregas (Feed)")]
    [InlineData("/Modulos/Compras/Views/aprobacionPreciosApp.cshtml", "<h1>Recetario</h1>")]
    [InlineData("/Modulos/Compras/Views/asistenteCompra.cshtml", "<h1>Recetario</h1>")]
    [InlineData("/Views/OcPublica/OcPublica.cshtml", "/oc/t0k/responder")]
    [InlineData("/Views/EnlaceComercialPro/DashboardCompras.cshtml", "Laboratorio")]
    [InlineData("/Views/EnlaceComercialPro/ProveedoresSDK.cshtml", "/api/EnlaceComercialPro/proveedores-sdk/lista")]
    public async Task CadaVistaQuePidenLosControladores_SeEncuentraYSeDibuja(string ruta, string contiene)
    {
        // The compiled item identifiers are root-relative paths, so a view that is missing or was
        // renamed fails here before any rendering is attempted.
        Assert.Contains(ruta, Portal.GetCustomAttributes<RazorCompiledItemAttribute>().Select(a => a.Identifier));

        var b = WebApplication.CreateBuilder();
        b.Services.AddControllersWithViews().AddApplicationPart(Portal);
        await using var app = b.Build();
        using var scope = app.Services.CreateScope();
        var http = new DefaultHttpContext { RequestServices = scope.ServiceProvider };
        // Puts a nonce in the request items so that anything reading "CspNonce" from
        // HttpContext.Items during rendering finds a value.
        http.Items["CspNonce"] = "n0nce";
        // With no executing file path and isMainPage true, the engine resolves the absolute path
        // as given instead of searching the view locations.
        var vista = scope.ServiceProvider.GetRequiredService<IRazorViewEngine>().GetView(null, ruta, isMainPage: true);
        Assert.True(vista.Success, ruta);

        // One dictionary serves every view. "Recetario" shows up in the expected
        // "<h1>Recetario</h1>" and "t0k" in the expected "/oc/t0k/responder", so changing these
        // values means changing the InlineData too.
        var datos = new ViewDataDictionary(new EmptyModelMetadataProvider(), new ModelStateDictionary())
        {
            ["TituloBase"] = "Recetario", ["Token"] = "t0k", ["Folio"] = "OC-7", ["Proveedor"] = "Granos SA",
            ["Total"] = 1160m, ["Moneda"] = "MXN", ["Anulada"] = false,
        };
        var salida = new StringWriter();
        // Views may touch TempData, so a real dictionary is built from the DI provider instead of
        // leaving it null.
        var temp = new TempDataDictionary(http, scope.ServiceProvider.GetRequiredService<ITempDataProvider>());
        await vista.View.RenderAsync(new ViewContext(new ActionContext(http, new RouteData(), new ActionDescriptor()),
            vista.View, datos, temp, salida, new HtmlHelperOptions()));

        var html = salida.ToString();
        // Every rendered view must carry "Enlace Comercial Pro", in addition to the marker
        // specific to that view.
        Assert.Contains("Enlace Comercial Pro", html);
        Assert.Contains(contiene, html);
    }
}
