/*
 * Renders each Marketing view through the real Razor engine, using the portal's compiled views,
 * and checks that the output comes wrapped in the shared layout. A minimal web host supplies the
 * view engine and the temp-data provider; the view is then rendered into a string.
 */
using System.Reflection;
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

namespace EnlaceComercialPro.Tests.Marketing;

public class VistasTests
{
    /// <summary>
    /// Views are looked up in the assembly that holds LandingPageService.
    /// </summary>
    private static readonly Assembly Portal = typeof(EnlaceComercialPro.Modulos.Marketing.Servicios.LandingPageService).Assembly;

    [Theory]
    [InlineData("/Modulos/Marketing/Views/Campanas/Index.cshtml", "Campañas")]
    [InlineData("/Modulos/Marketing/Views/Landings/Index.cshtml", "landings-page.js")]
    [InlineData("/Modulos/Marketing/Views/Landings/Editor.cshtml", "/diseno")]
    [InlineData("/Modulos/Marketing/Views/Marketing/Index.cshtml", "marketing-page.js")]
    public async Task CadaVistaQuePidenLosControladores_SeEncuentraYSeDibujaConElLayout(string ruta, string contiene)
    {
        // Fails early, with a clear message, if the view was never compiled into that assembly.
        Assert.Contains(ruta, Portal.GetCustomAttributes<RazorCompiledItemAttribute>().Select(a => a.Identifier));

        var b = WebApplication.CreateBuilder();
        b.Services.AddControllersWithViews().AddApplicationPart(Portal);
        await using var app = b.Build();
        using var scope = app.Services.CreateScope();
        var http = new DefaultHttpContext { RequestServices = scope.ServiceProvider };
        http.Request.Path = "/Crm/Campanas";
        // The layout reads the nonce from the request items; the check below requires it on the
        // emitted tags, so dropping this item makes every case fail.
        http.Items["CspNonce"] = "n0nce";
        var salida = new StringWriter();
        var motor = scope.ServiceProvider.GetRequiredService<IRazorViewEngine>();
        // The path is absolute, so no controller or route data is needed to locate the view.
        var vista = motor.GetView(null, ruta, isMainPage: true);
        Assert.True(vista.Success, ruta);

        var accion = new ActionContext(http, new RouteData(), new ActionDescriptor());
        var datos = new ViewDataDictionary(new EmptyModelMetadataProvider(), new ModelStateDictionary());
        var temp = new TempDataDictionary(http, scope.ServiceProvider.GetRequiredService<ITempDataProvider>());
        await vista.View.RenderAsync(new ViewContext(accion, vista.View, datos, temp, salida, new HtmlHelperOptions()));

        var html = salida.ToString();
        Assert.Contains("Enlace Comercial Pro", html);
        Assert.Contains(contiene, html);
        Assert.Contains("nonce=\"n0nce\"", html);
    }
}
