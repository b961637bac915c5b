/*
 * Checks phone pairing through ConexionMovilController, built directly with a configuration that
 * holds only the public base URL. Enlace returns an https link whose c parameter carries a code.
 * Given that code, Pagina marks the pairing valid for the same user, with the name trimmed, and
 * renders a view the Razor engine can find. An unknown code renders the page marked invalid, and a
 * base URL that is not https yields no link.
 */
using System.Text.Json;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Razor;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;
using SynoBex.Modulos.Plataforma.Controllers;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>Pairing a phone: staff get a one-time link; the public page opens it for that user only while it is valid.</summary>
public class ConexionMovilTests
{
    private static ConexionMovilController Controlador(IServiceProvider sp, string baseUrl)
    {
        var cfg = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?> { ["SitePublicSettings:PublicBaseUrl"] = baseUrl }).Build();
        var http = new DefaultHttpContext { RequestServices = sp };
        // Controller and action route values let the Razor engine locate Pagina's view.
        var contexto = new ActionContext(http, new Microsoft.AspNetCore.Routing.RouteData(
            new Microsoft.AspNetCore.Routing.RouteValueDictionary { ["controller"] = "ConexionMovil", ["action"] = "Pagina" }),
            new Microsoft.AspNetCore.Mvc.Controllers.ControllerActionDescriptor());
        return new ConexionMovilController(cfg, NullLogger<ConexionMovilController>.Instance) { ControllerContext = new ControllerContext(contexto) };
    }

    [Fact]
    public void El_enlace_emitido_abre_la_pagina_de_su_usuario()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var c = Controlador(scope.ServiceProvider, "https://erp.ejemplo.mx");

        // The padded " ana " is expected back as "ana" on the page.
        var r = JsonSerializer.SerializeToElement(((ObjectResult)c.Enlace(new ConexionMovilReq { Usuario = " ana " })).Value);
        Assert.True(r.GetProperty("ok").GetBoolean());
        var url = r.GetProperty("url").GetString()!;
        Assert.StartsWith("https://erp.ejemplo.mx/movil/conectar?c=", url);

        // The code is everything after "?c=" in the issued URL.
        var pagina = Assert.IsType<ViewResult>(c.Pagina(url.Split("?c=")[1]));
        Assert.Equal(true, pagina.ViewData["ConexionValida"]);
        Assert.Equal("ana", pagina.ViewData["UsuarioActivo"]);
        Assert.True(scope.ServiceProvider.GetRequiredService<IRazorViewEngine>().FindView(c.ControllerContext, pagina.ViewName!, isMainPage: true).Success);

        // A well-formed 32-character hex code that was never issued still renders the view, but
        // with ConexionValida false.
        Assert.Equal(false, ((ViewResult)c.Pagina("0123456789abcdef0123456789abcdef")).ViewData["ConexionValida"]);
    }

    [Fact]
    public void Sin_direccion_https_no_se_emite_enlace()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var r = JsonSerializer.SerializeToElement(((ObjectResult)Controlador(scope.ServiceProvider, "http://erp.ejemplo.mx").Enlace(new ConexionMovilReq { Usuario = "ana" })).Value);
        Assert.False(r.GetProperty("ok").GetBoolean());
    }
}
