/*
 * Renders the marketing campaigns page through the shared portal host to check the suite sidebar
 * drawn by the layout. Dibujar builds a request context by hand for a given user and renders the
 * view by its absolute path. Enlace then isolates the attributes of one link so each test can
 * inspect its data-stub marker. A signed-in user must see fourteen menu items and an anonymous one
 * none.
 */
using System.Security.Claims;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Abstractions;
using Microsoft.AspNetCore.Mvc.ModelBinding;
using Microsoft.AspNetCore.Mvc.Razor;
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.AspNetCore.Mvc.ViewFeatures;
using Microsoft.AspNetCore.Routing;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Suite;

public class SidebarLayoutTests
{
    /// <summary>A page of the program that uses the layout, drawn with the host's own services.</summary>
    private static async Task<string> Dibujar(ClaimsPrincipal usuario)
    {
        // Each render gets its own DI scope, which is disposed when Dibujar returns.
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var http = new DefaultHttpContext { RequestServices = scope.ServiceProvider, User = usuario };
        // The view runs outside any request pipeline, so the path, the nonce item and the
        // accessor's HttpContext are filled in here for whatever the layout reads.
        http.Request.Path = "/Crm/Campanas";
        http.Items["CspNonce"] = "n0nce";
        scope.ServiceProvider.GetRequiredService<IHttpContextAccessor>().HttpContext = http;

        var vista = scope.ServiceProvider.GetRequiredService<IRazorViewEngine>()
            .GetView(null, "/Modulos/Marketing/Views/Campanas/Index.cshtml", isMainPage: true);
        var salida = new StringWriter();
        var datos = new ViewDataDictionary(new EmptyModelMetadataProvider(), new ModelStateDictionary());
        var temp = new TempDataDictionary(http, scope.ServiceProvider.GetRequiredService<ITempDataProvider>());
        await vista.View.RenderAsync(new ViewContext(new ActionContext(http, new RouteData(), new ActionDescriptor()),
            vista.View, datos, temp, salida, new HtmlHelperOptions()));
        return salida.ToString();
    }

    private static string Enlace(string html, string url)
    {
        // Returns the text from href up to the next '>', so only attributes written after href are
        // seen; a data-stub placed before href would be missed.
        var i = html.IndexOf($"href=\"{url}\"", StringComparison.Ordinal);
        Assert.True(i >= 0, $"{url} no aparece");
        return html.Substring(i, html.IndexOf('>', i) - i);
    }

    [Fact]
    public async Task Layout_ConSesion_MuestraElMenuDeLaSuiteConLasEntradasComercialesVivas()
    {
        var html = await Dibujar(new ClaimsPrincipal(new ClaimsIdentity(new[]
        {
            new Claim(ClaimTypes.Name, "ana"),
            new Claim(ClaimTypes.Role, "Administrador"),
        }, "prueba")));

        Assert.Contains("<nav><ul>", html);
        // Splitting on the item markup and subtracting one counts its occurrences.
        Assert.Equal(14, html.Split("<li class=\"sidebar-item\">").Length - 1);
        foreach (var url in new[] { "/api/EnlaceComercialPro/facturas-sdk", "/api/EnlaceComercialPro/pagos-sdk", "/api/EnlaceComercialPro/portal-pedidos", "/Configuracion" })
            Assert.DoesNotContain("data-stub", Enlace(html, url));
        Assert.Contains("data-stub=\"stub\"", Enlace(html, "/api/EnlaceCRM/pipeline?tab=ventas"));
        Assert.Contains("<h1>Campañas</h1>", html);
    }

    [Fact]
    public async Task Layout_SinSesion_NoMuestraElMenu()
    {
        var html = await Dibujar(new ClaimsPrincipal(new ClaimsIdentity()));

        Assert.Contains("Enlace Comercial Pro", html);
        // An identity with no authentication type is unauthenticated, and the layout must then
        // leave out every sidebar item while still showing the brand.
        Assert.DoesNotContain("sidebar-item", html);
    }
}
