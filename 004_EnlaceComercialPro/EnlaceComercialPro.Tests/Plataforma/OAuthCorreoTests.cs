/*
 * Checks linking a mailbox by OAuth. The start action redirects to the provider's authorize URL
 * with a state held by EstadosOAuth, and the callback refuses a state it no longer holds.
 * Controlador builds both the controller and OAuthCorreoServicio from one in-memory configuration,
 * so each test chooses which client ids exist.
 */
using EnlaceComercialPro.Modulos.Plataforma.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>Linking a mailbox by OAuth: the start sends to the provider with a one-use state; the return refuses an unknown state.</summary>
public class OAuthCorreoTests
{
    private static OAuthController Controlador(Dictionary<string, string?> claves)
    {
        var cfg = new ConfigurationBuilder().AddInMemoryCollection(claves).Build();
        var http = new DefaultHttpContext();
        http.Request.Scheme = "https";
        http.Request.Host = new HostString("erp.ejemplo.mx");
        return new OAuthController(cfg, new OAuthCorreoServicio(cfg, NullLogger<OAuthCorreoServicio>.Instance))
        {
            ControllerContext = new ControllerContext { HttpContext = http },
        };
    }

    [Fact]
    public async Task Inicio_de_Google_redirige_con_un_estado_que_sirve_una_sola_vez()
    {
        // The redirect_uri is built from PublicBaseUrl, as the escaped callback address checked
        // below shows.
        var c = Controlador(new() { ["GoogleOAuth:ClientId"] = "cliente-1", ["SitePublicSettings:PublicBaseUrl"] = "https://erp.ejemplo.mx" });

        var url = Assert.IsType<RedirectResult>(c.LoginGoogle("ana@ejemplo.mx")).Url;
        Assert.StartsWith("https://accounts.google.com/o/oauth2/v2/auth?client_id=cliente-1", url);
        Assert.Contains("redirect_uri=" + Uri.EscapeDataString("https://erp.ejemplo.mx/api/oauth/google/callback"), url);
        // Takes the state value out of the query string and unescapes it to get the raw key.
        var estado = Uri.UnescapeDataString(url.Split("&state=")[1].Split('&')[0]);

        // The first Consumir returns the stored entry with its email and removes it, so the second
        // returns null.
        Assert.Equal("ana@ejemplo.mx", EstadosOAuth.Consumir(estado)?.Email);
        Assert.Null(EstadosOAuth.Consumir(estado));
        // The state issued by the Google start has already been consumed, so the callback treats
        // it as unknown and answers BadRequest.
        Assert.IsType<BadRequestObjectResult>(await c.MicrosoftCallback("codigo", estado, null));
    }

    [Fact]
    public void Sin_cliente_configurado_el_inicio_se_rechaza()
    {
        // With no client ids configured, both start actions refuse rather than redirect.
        var c = Controlador(new());
        Assert.IsType<BadRequestObjectResult>(c.LoginMicrosoft("ana@ejemplo.mx"));
        Assert.IsType<BadRequestObjectResult>(c.LoginGoogle("ana@ejemplo.mx"));
    }
}
