/*
 * Drives MovilAdminController, the mobile app's admin panel, with a signed-in Admin user and a
 * distribution folder set through Plataforma:DistMovil. Panel builds each controller over a
 * temporary folder, so a test can add or leave out the published package. Json unwraps an Ok
 * result into a JsonElement so its anonymous payload can be read. The tests cover the download
 * link, the view lookup and the input checks of agent assignment.
 */
using System.Net;
using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Plataforma.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>The app's admin panel: the APK link and the checks made before any database.</summary>
public class MovilAdminTests
{
    private static MovilAdminController Panel(IServiceProvider sp, string carpeta)
    {
        // The in-memory configuration is passed to ActivatorUtilities as an explicit argument, so
        // this controller uses it for its IConfiguration parameter instead of the container's
        // configuration.
        var cfg = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?> { ["Plataforma:DistMovil"] = carpeta }).Build();
        var http = new DefaultHttpContext { RequestServices = sp };
        // The scheme and host set here form the absolute link that EnlaceDescarga returns, as the
        // assertion below shows.
        http.Request.Scheme = "https";
        http.Request.Host = new HostString("portal.example");
        http.Connection.RemoteIpAddress = IPAddress.Loopback;
        http.User = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(ClaimTypes.Name, "ana"), new Claim(ClaimTypes.Role, "Admin") }, "prueba"));
        var c = ActivatorUtilities.CreateInstance<MovilAdminController>(sp, cfg);
        c.ControllerContext = new ControllerContext { HttpContext = http };
        return c;
    }

    /// <summary>
    /// Serialising the Ok value turns an anonymous object into JSON whose properties can be read by
    /// name. Any result other than Ok fails here.
    /// </summary>
    private static JsonElement Json(IActionResult r) => JsonSerializer.SerializeToElement(Assert.IsType<OkObjectResult>(r).Value);

    [Fact]
    public async Task El_enlace_del_apk_solo_sale_con_un_paquete_publicado()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var carpeta = Directory.CreateTempSubdirectory().FullName;
        var c = Panel(scope.ServiceProvider, carpeta);

        // An empty folder holds no package, so ok is false.
        Assert.False(Json(await c.EnlaceDescarga()).GetProperty("ok").GetBoolean());
        File.WriteAllText(Path.Combine(carpeta, "app.apk"), "x");
        // Once an APK and a version.json naming it are present, the link is offered.
        File.WriteAllText(Path.Combine(carpeta, "version.json"), "{\"versionCode\":3,\"versionName\":\"1.2\",\"file\":\"app.apk\"}");

        // The link is built from the request's scheme and host plus the controller's download
        // route.
        var ok = Json(await c.EnlaceDescarga());
        Assert.True(ok.GetProperty("ok").GetBoolean());
        Assert.Equal("https://portal.example/movil-admin/descargar-apk", ok.GetProperty("url").GetString());
    }

    [Fact]
    public void El_panel_encuentra_su_pagina()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var v = Assert.IsType<ViewResult>(Panel(scope.ServiceProvider, Path.GetTempPath()).Index());
        // Resolves the returned view name through the real view engine, so a moved or renamed
        // .cshtml fails this test.
        Assert.True(scope.ServiceProvider.GetRequiredService<Microsoft.AspNetCore.Mvc.ViewEngines.ICompositeViewEngine>().GetView(null, v.ViewName!, isMainPage: true).Success);
    }

    [Fact]
    public async Task Asignar_agente_pide_una_empresa_y_un_cuerpo()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var c = Panel(scope.ServiceProvider, Directory.CreateTempSubdirectory().FullName);

        // A null body gets the generic invalid-data message. A body with an agent id but no
        // company gets a message about the company.
        Assert.Equal("Datos inválidos", Json(await c.Agente(1, null!)).GetProperty("mensaje").GetString());
        Assert.Contains("empresa", Json(await c.Agente(1, new MovilAgenteReq { SalesRepContactID = 5 })).GetProperty("mensaje").GetString());
    }
}
