/*
 * Boots an in-process ASP.NET Core host on the test server with the portal assembly's Razor Pages
 * and one cookie authentication scheme, then requests Finanzas pages through its test client.
 * Pages with no login requirement must return 200 and contain both their own heading text and the
 * shared layout title. Pages with an authorization requirement must redirect to the login path.
 * Each test builds, starts and disposes its own host, so no state carries from one case to the
 * next.
 */
using System.Net;
using System.Reflection;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Mvc.RazorPages;
using Microsoft.AspNetCore.Routing;
using Microsoft.AspNetCore.TestHost;
using Microsoft.Extensions.DependencyInjection;
using Xunit;

namespace EnlaceComercialPro.Tests.Finanzas;

public class PaginasTests
{
    /// <summary>
    /// Any portal type can serve as the anchor here. AddApplicationPart needs that assembly so that
    /// a host built in the test project discovers the pages compiled into it.
    /// </summary>
    private static readonly Assembly Portal = typeof(EnlaceComercialPro.Pages.Finanzas.AbonoModel).Assembly;

    private static async Task<WebApplication> AppAsync()
    {
        var b = WebApplication.CreateBuilder();
        b.WebHost.UseTestServer();
        // The cookie scheme handles the challenge. An anonymous request to a guarded page
        // therefore becomes a redirect to the cookie handler's default /Account/Login path.
        b.Services.AddAuthentication("prueba").AddCookie("prueba");
        b.Services.AddAuthorization();
        b.Services.AddRazorPages().AddApplicationPart(Portal);
        var app = b.Build();
        app.UseRouting();
        app.UseAuthentication();
        app.UseAuthorization();
        app.MapRazorPages();
        await app.StartAsync();
        return app;
    }

    [Theory]
    [InlineData("/Finanzas/Abono", "Registrar Abono")]
    [InlineData("/Finanzas/Cargo", "Cargo")]
    [InlineData("/Finanzas/ConciliarEstado", "Conciliaci")]
    public async Task Las_paginas_de_Finanzas_se_dibujan_con_el_layout(string ruta, string contiene)
    {
        await using var app = await AppAsync();
        var r = await app.GetTestClient().GetAsync(ruta);

        var html = await r.Content.ReadAsStringAsync();
        Assert.Equal(HttpStatusCode.OK, r.StatusCode);
        Assert.Contains(contiene, html);
        Assert.Contains("Enlace Comercial Pro", html);
    }

    [Theory]
    [InlineData("/Finanzas/FacturasBritevex")]
    [InlineData("/Finanzas/RepsBritevex")]
    [InlineData("/Finanzas/SATXMLRecibidos")]
    public async Task Las_paginas_con_Authorize_piden_sesion(string ruta)
    {
        await using var app = await AppAsync();
        var r = await app.GetTestClient().GetAsync(ruta);

        Assert.Equal(HttpStatusCode.Redirect, r.StatusCode);
        // The handler appends a ReturnUrl query to the login address, so only the start of the
        // address is compared.
        Assert.StartsWith("/Account/Login", r.Headers.Location!.PathAndQuery);
    }
}
