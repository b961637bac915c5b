/*
 * Renders the sidebar view component through an in-memory ASP.NET Core host and checks the HTML it
 * returns. Render builds a fresh WebApplication on the test server for every call. It registers
 * the given context provider as a singleton so the component can resolve it, and loads the test
 * assembly and the component's assembly as application parts before requesting /sidebar. Link then
 * isolates one anchor by its exact href so that its classes and attributes can be asserted.
 */
using EnlaceSuite.Shared.Services;
using EnlaceSuite.Shared.ViewComponents;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.TestHost;
using Microsoft.Extensions.DependencyInjection;
using Xunit;

namespace EnlaceSuite.Tests;

/// <summary>
/// Gives the view component a route, since a view component cannot be requested directly over HTTP.
/// </summary>
public class SidebarController : Controller
{
    [HttpGet("/sidebar")]
    public IActionResult Index() => ViewComponent("Sidebar");
}

public class SidebarViewComponentTests
{
    /// <summary>
    /// The positional properties fill the provider's members; Roles is always empty here.
    /// </summary>
    private sealed record Contexto(string AppActual, string UrlActual, IReadOnlyCollection<string> Permisos)
        : ISuiteContextProvider
    {
        public IReadOnlyCollection<string> Roles { get; } = Array.Empty<string>();
    }

    private static async Task<string> Render(ISuiteContextProvider ctx)
    {
        var builder = WebApplication.CreateBuilder();
        builder.WebHost.UseTestServer();
        builder.Services.AddSingleton(ctx);
        builder.Services.AddControllersWithViews()
            .AddApplicationPart(typeof(SidebarController).Assembly)
            .AddApplicationPart(typeof(SidebarViewComponent).Assembly);
        // Each render gets its own host, disposed after the request, so contexts never leak
        // between calls.
        await using var app = builder.Build();
        app.MapControllers();
        await app.StartAsync();
        return await app.GetTestClient().GetStringAsync("/sidebar");
    }

    private static string Link(string html, string url)
    {
        // The closing quote is part of the search, so "/" matches only href="/" and not
        // "/Configuracion".
        var i = html.IndexOf($"href=\"{url}\"", StringComparison.Ordinal);
        Assert.True(i >= 0, $"{url} not rendered");
        // Returns from href up to, but not including, the next '>', e.g. `href="/"
        // class="sidebar-link" `.
        return html.Substring(i, html.IndexOf('>', i) - i);
    }

    [Fact]
    public async Task Sidebar_ShowsEntriesThePermissionsAllow()
    {
        // No entry of the built-in menu lists PermisosRequiere, so every entry is allowed to any user.
        foreach (var permisos in new[] { Array.Empty<string>(), new[] { "Nomina.Ver" } })
        {
            var html = await Render(new Contexto("ECP", "/", permisos));
            Assert.Contains("<li class=\"sidebar-header\">CRM</li>", html);
            Assert.Contains("<li class=\"sidebar-header\">Administraci&#xF3;n</li>", html);
            foreach (var url in new[] { "/", "/api/EnlaceComercialPro/facturas-sdk", "/Configuracion", "/MiCuenta", "/Account/Logout" })
                Link(html, url);
            // Split returns one piece more than the number of separators, so subtracting 1 counts
            // the items: 14 for both permission sets.
            Assert.Equal(14, html.Split("<li class=\"sidebar-item\">").Length - 1);
        }
    }

    [Fact]
    public async Task Sidebar_ProductKeySelectsTheMenu_AndMarksTheActiveEntry()
    {
        var ecp = await Render(new Contexto("ECP", "/configuracion/usuarios", Array.Empty<string>()));
        Assert.DoesNotContain("data-stub", Link(ecp, "/api/EnlaceComercialPro/pagos-sdk"));
        // Under key "ECP" the CRM link carries the stub class and attribute, while the ECP
        // payments link does not.
        Assert.Contains("class=\"sidebar-link menu-link-stub\"  data-stub=\"stub\"", Link(ecp, "/api/EnlaceCRM/pipeline?tab=ventas"));
        Assert.Contains("class=\"sidebar-link active\"", Link(ecp, "/Configuracion"));
        // With the current URL /configuracion/usuarios, only /Configuracion is active; the root
        // link's whole tag, trailing space included, is pinned exactly.
        Assert.Equal("href=\"/\" class=\"sidebar-link\" ", Link(ecp, "/"));

        // Under key "ENLACE_COMERCIAL_PRO" the stub marking flips: the ECP payments link becomes a
        // stub and /Configuracion is not one.
        var otra = await Render(new Contexto("ENLACE_COMERCIAL_PRO", "/", Array.Empty<string>()));
        Assert.Contains("data-stub=\"stub\"", Link(otra, "/api/EnlaceComercialPro/pagos-sdk"));
        Assert.DoesNotContain("data-stub", Link(otra, "/Configuracion"));
    }
}
