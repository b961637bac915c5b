/*
 * Tests the web-to-lead QR action for anonymous and signed-in users. The controller is built from
 * inert fakes, an empty configuration and a bare HTTP context.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Crm.Controllers;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Tests.Soporte;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>Web-to-lead — the campaign QR is drawn only for a signed-in user.</summary>
public class WebToLeadTests
{
    private static WebToLeadController Controlador(params Claim[] claims)
    {
        // With no claims the identity has no authentication type, so it counts as anonymous. With
        // claims, the prueba type makes it authenticated. Scheme and host are set by hand because
        // a bare DefaultHttpContext leaves them empty.
        var http = new DefaultHttpContext { User = new ClaimsPrincipal(claims.Length == 0 ? new ClaimsIdentity() : new ClaimsIdentity(claims, "prueba")) };
        http.Request.Scheme = "https";
        http.Request.Host = new HostString("crm.ejemplo.mx");
        return new WebToLeadController(Grabadora.Crear<IPipelineRepository>().Falso, Grabadora.Crear<ILeadScoringService>().Falso,
            Grabadora.Crear<ILeadRoutingService>().Falso, Grabadora.Crear<IAutomationEngineService>().Falso, Grabadora.Crear<INotificacionesService>().Falso,
            Grabadora.Crear<ICrmDbContext>().Falso, new ConfigurationBuilder().Build(), null!)
        {
            ControllerContext = new ControllerContext { HttpContext = http }
        };
    }

    [Fact]
    public void Qr_AnonimoEsRetado_ConSesionDevuelvePng()
    {
        Assert.IsType<ChallengeResult>(Controlador().Qr());

        var png = Assert.IsType<FileContentResult>(Controlador(new Claim(ClaimTypes.Name, "ana")).Qr(campaign: "mayo", size: 99));
        Assert.Equal("image/png", png.ContentType);
        // A campaign and a size of 99 still yield an image. The first four bytes are compared with
        // a fixed header, so the body itself is checked and not only its content type.
        Assert.Equal(new byte[] { 0x89, 0x50, 0x4E, 0x47 }, png.FileContents.Take(4).ToArray());
    }
}
