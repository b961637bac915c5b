/*
 * Checks that the email tracking pixel, click redirect and unsubscribe page still answer for a
 * token that does not parse. They use a CrmDbContext built from empty settings, which has no CRM
 * connection. Con gives each controller a bare HTTP context so the actions can write response
 * headers.
 */
using EnlaceComercialPro.Modulos.Crm.Controllers;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>The mail-tracking controllers: pixel, click and unsubscribe still answer when the token or the CRM database is missing.</summary>
public class CorreoSeguimientoRutasTests
{
    private static readonly IConfiguration Config = new ConfigurationBuilder().Build();
    private static readonly CrmDbContext SinBase = new(Config);

    private static T Con<T>(T c) where T : Controller
    {
        c.ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() };
        return c;
    }

    [Fact]
    public async Task Pixel_TokenInvalido_DevuelveLaImagenSinCache()
    {
        var c = Con(new EmailTrackController(new OutboxService(SinBase), SinBase, Config));

        var r = Assert.IsType<FileContentResult>(await c.Abrir("no-valido"));

        Assert.Equal("image/gif", r.ContentType);
        // The GIF is still returned, and the response forbids caching with no-store.
        Assert.Contains("no-store", c.Response.Headers.CacheControl.ToString());
    }

    [Fact]
    public async Task Clic_TokenInvalido_RedirigeALaRaiz()
    {
        var c = Con(new EmailTrackController(new OutboxService(SinBase), SinBase, Config));

        // An unreadable click token sends the user to the site root instead of an error.
        Assert.Equal("/", Assert.IsType<RedirectResult>(await c.Clic("no-valido")).Url);
    }

    [Fact]
    public async Task Baja_TokenInvalido_MuestraEnlaceNoValido()
    {
        var c = Con(new EmailBajaController(new OutboxService(SinBase), SinBase, Config));

        var r = Assert.IsType<ContentResult>(await c.Get("no-valido"));

        Assert.Contains("Este enlace no es válido o ha expirado.", r.Content);
    }
}
