/*
 * Builds CotizadorBritevexController over a real BritevexMarketplaceLicenciaService that sends
 * through HttpFalso, and checks the EstadoLicencia action. The service and the controller share
 * one CotizadorCookieStore built from in-memory configuration with a session cookie. Constructor
 * dependencies not needed on this path are passed as null. A licence found by the marketplace
 * comes back as 200 with an EstadoLicenciaBritevex, and an expired session is reported as 502.
 */
using System.Net;
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Integraciones.Modelos;
using EnlaceComercialPro.Modulos.Integraciones.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Controllers;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Integraciones;

public class CotizadorBritevexControllerTests
{
    private static CotizadorBritevexController Controlador(HttpFalso http, string usuario)
    {
        var config = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?>
        {
            ["Britevex:Marketplace:LicenciaBaseUrl"] = "https://mkt.test/",
            ["Britevex:Marketplace:SessionCookie"] = "sesion=abc",
        }).Build();
        var cookies = new CotizadorCookieStore(config);
        var licencias = new BritevexMarketplaceLicenciaService(http, config, cookies,
            NullLogger<BritevexMarketplaceLicenciaService>.Instance);
        // Sin claim de apellido el filtro de dueño es null: no se consulta la base.
        var user = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(ClaimTypes.Name, usuario) }, "test"));
        return new CotizadorBritevexController(null!, config, licencias, null!, cookies, null!,
            NullLogger<CotizadorBritevexController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = user } },
        };
    }

    [Fact]
    public async Task EstadoLicencia_ConsultaElMarketplace_YDevuelveLaLicencia()
    {
        var http = new HttpFalso(_ => HttpFalso.Texto("""
            {"Mensaje":"","Result":{"Data":{"licencia":{"lote":"L-9","productoId":7,"vigente":true}}}}
            """));

        // The serie arrives padded with spaces but the query carries ab-12, so it is trimmed
        // before the request. Product 7 is passed explicitly.
        var r = await Controlador(http, "ana").EstadoLicencia(" ab-12 ", 7);

        var ok = Assert.IsType<OkObjectResult>(r);
        var licencia = Assert.IsType<EstadoLicenciaBritevex>(ok.Value);
        Assert.Equal("L-9", licencia.Lote);
        Assert.Contains("Serie=ab-12&ProductoId=7", Assert.Single(http.Peticiones).RequestUri!.Query);
    }

    [Fact]
    public async Task EstadoLicencia_SesionCaducada_Es502()
    {
        // The 302 makes the service report an expired session, and the action turns that into an
        // ObjectResult with status 502.
        var http = new HttpFalso(_ => new HttpResponseMessage(HttpStatusCode.Found));
        var r = await Controlador(http, "beto").EstadoLicencia("S1");
        Assert.Equal(502, Assert.IsType<ObjectResult>(r).StatusCode);
    }
}
