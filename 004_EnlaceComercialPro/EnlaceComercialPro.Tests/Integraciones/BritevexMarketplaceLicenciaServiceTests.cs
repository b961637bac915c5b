/*
 * Exercises BritevexMarketplaceLicenciaService.ConsultarAsync against HttpFalso, which records
 * each outgoing request and replies with a canned response. In-memory configuration supplies the
 * base URL, the session cookie and an optional default product id. The same configuration feeds
 * the CotizadorCookieStore from which the service reads the cookie. The tests pin the request URL
 * and Cookie header and the mapping of the JSON payload into the result. They also pin how these
 * cases set Error and SesionExpirada: redirects, 404s, HTML bodies, server errors, network
 * failures, marketplace messages and caller cancellation.
 */
using System.Net;
using EnlaceComercialPro.Modulos.Integraciones.Servicios;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Integraciones;

public class BritevexMarketplaceLicenciaServiceTests
{
    /// <summary>
    /// This is the expected error for an expired session when a cookie was sent. With no cookie
    /// configured the error is an empty string instead.
    /// </summary>
    private const string Caducada = "La sesión del Marketplace caducó. Actualiza la cookie y reintenta.";

    private static BritevexMarketplaceLicenciaService Servicio(HttpFalso http, string? cookie, string? productoConfig = null)
    {
        var config = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?>
        {
            ["Britevex:Marketplace:LicenciaBaseUrl"] = "https://mkt.test/",
            ["Britevex:Marketplace:SessionCookie"] = cookie,
            ["Britevex:Marketplace:ProductoIdSAT"] = productoConfig,
        }).Build();
        return new BritevexMarketplaceLicenciaService(http, config, new CotizadorCookieStore(config),
            NullLogger<BritevexMarketplaceLicenciaService>.Instance);
    }

    [Fact]
    public async Task Consultar_LeeLaLicenciaDeResultData_ConLaCookieDeSesion()
    {
        // The due date is ten days after today's local date, so DiasParaVencer must come out as
        // exactly 10 on whatever day the test runs.
        var vence = DateTime.Now.Date.AddDays(10).ToString("yyyy-MM-dd");
        // The payload mixes key casing (Version, Vencimiento, lote) and sends demo as the string
        // "true", yet Demo is expected to be null. The expected distributor is the second entry,
        // the one that carries ultimaVersionFacturacionOperacion.
        var http = new HttpFalso(_ => HttpFalso.Texto("""
            {"Mensaje":"","Result":{"Data":{"licencia":{
              "lote":"L-1","productoId":7,"producto":"SAT","rfc":"AAA010101AAA","Version":"12.1",
              "usuarios":3,"vigente":true,"bloqueada":false,"demo":"true","Vencimiento":"VENCE",
              "distribuidor":[{"nombre":"Viejo"},{"nombre":"Nuevo","ultimaVersionFacturacionOperacion":"2.1"}]}}}}
            """.Replace("VENCE", vence)));

        var r = await Servicio(http, "sesion=abc").ConsultarAsync("AB&C 1234");

        var peticion = Assert.Single(http.Peticiones);
        // The serie is URL-encoded: & becomes %26 and the space becomes %20. No product is given
        // in configuration or in the call, and the request still carries ProductoId=7.
        Assert.Equal("https://mkt.test/api/PortalClientes/ObtenerLicenciaPorSerie?Charset=utf-8&Serie=AB%26C%201234&ProductoId=7",
            peticion.RequestUri!.AbsoluteUri);
        Assert.Equal("sesion=abc", peticion.Headers.GetValues("Cookie").Single());
        Assert.Null(r.Error);
        Assert.False(r.SesionExpirada);
        Assert.Equal("AB&C 1234", r.Serie);
        Assert.Equal("L-1", r.Lote);
        Assert.Equal(7, r.ProductoId);
        Assert.Equal("12.1", r.Version);
        Assert.Equal(3, r.Usuarios);
        Assert.True(r.Vigente);
        Assert.False(r.Bloqueada);
        Assert.Null(r.Demo);
        Assert.Equal(10, r.DiasParaVencer);
        Assert.Equal("Nuevo", r.Distribuidor);
        Assert.Equal("2.1", r.UltimaFactura);
    }

    [Fact]
    public async Task SerieVacia_NoConsulta()
    {
        // HttpFalso records a request before it calls the responder. An empty Peticiones list
        // therefore proves that a whitespace-only serie is rejected without any HTTP call.
        var http = new HttpFalso(_ => throw new InvalidOperationException());
        var r = await Servicio(http, null).ConsultarAsync("  ");
        Assert.Equal("Indica la serie de la licencia.", r.Error);
        Assert.Empty(http.Peticiones);
    }

    [Fact]
    public async Task ProductoExplicito_GanaAlDeConfiguracion()
    {
        var http = new HttpFalso(_ => HttpFalso.Texto("{}"));
        var servicio = Servicio(http, null, productoConfig: "12");

        // The configured product 12 applies when the call names none. An explicit productoId of 3
        // overrides it.
        await servicio.ConsultarAsync("S1");
        await servicio.ConsultarAsync("S1", productoId: 3);

        Assert.EndsWith("ProductoId=12", http.Peticiones[0].RequestUri!.Query);
        Assert.EndsWith("ProductoId=3", http.Peticiones[1].RequestUri!.Query);
    }

    [Fact]
    public async Task Redireccion_EsSesionCaducada()
    {
        // A 302 Found response is read as an expired session, and the error is the Caducada text.
        var http = new HttpFalso(_ => new HttpResponseMessage(HttpStatusCode.Found));
        var r = await Servicio(http, "sesion=vieja").ConsultarAsync("S1");
        Assert.True(r.SesionExpirada);
        Assert.Equal(Caducada, r.Error);
    }

    [Fact]
    public async Task SinCookie_404EsSesionCaducadaSinMensaje_YNoMandaCookie()
    {
        // With no cookie, a 404 also counts as an expired session. Error is empty in that case,
        // and the request must carry no Cookie header.
        var http = new HttpFalso(_ => new HttpResponseMessage(HttpStatusCode.NotFound));
        var r = await Servicio(http, null).ConsultarAsync("S1");
        Assert.True(r.SesionExpirada);
        Assert.Equal("", r.Error);
        Assert.False(http.Peticiones[0].Headers.Contains("Cookie"));
    }

    [Fact]
    public async Task RespuestaHtml_EsSesionCaducada()
    {
        // The body starts with whitespace and then <html>. An HTML body in place of JSON still
        // counts as an expired session.
        var http = new HttpFalso(_ => HttpFalso.Texto("  <html><body>Inicia sesión</body></html>"));
        var r = await Servicio(http, "sesion=abc").ConsultarAsync("S1");
        Assert.True(r.SesionExpirada);
        Assert.Equal(Caducada, r.Error);
    }

    [Fact]
    public async Task ErrorDelServidor_YErrorDeRed_SonMarketplaceNoDisponible()
    {
        // A 503 response and a thrown HttpRequestException both map to MsgNoDisponible. The 503 is
        // not flagged as an expired session.
        var r500 = await Servicio(new HttpFalso(_ => new HttpResponseMessage(HttpStatusCode.ServiceUnavailable)), "c=1").ConsultarAsync("S1");
        var red = await Servicio(new HttpFalso(_ => throw new HttpRequestException("sin red")), "c=1").ConsultarAsync("S1");
        Assert.Equal(BritevexMarketplaceLicenciaService.MsgNoDisponible, r500.Error);
        Assert.Equal(BritevexMarketplaceLicenciaService.MsgNoDisponible, red.Error);
        Assert.False(r500.SesionExpirada);
    }

    [Fact]
    public async Task MensajeDelMarketplace_SePasaTalCual_YSinLicenciaEsError()
    {
        // A non-empty Mensaje is returned as Error exactly as sent. A null licencia produces a
        // fixed error instead.
        var conMensaje = await Servicio(new HttpFalso(_ => HttpFalso.Texto("""{"Mensaje":"Serie no encontrada"}""")), "c=1").ConsultarAsync("S1");
        var sinLicencia = await Servicio(new HttpFalso(_ => HttpFalso.Texto("""{"Result":{"Data":{"licencia":null}}}""")), "c=1").ConsultarAsync("S1");
        Assert.Equal("Serie no encontrada", conMensaje.Error);
        Assert.Equal("Respuesta del Marketplace sin datos de licencia.", sinLicencia.Error);
    }

    [Fact]
    public async Task CancelacionDelLlamador_SePropaga()
    {
        using var cts = new CancellationTokenSource();
        // The token is cancelled before the call, and HttpFalso throws on it. The service must let
        // OperationCanceledException escape rather than fold it into an error result.
        cts.Cancel();
        var servicio = Servicio(new HttpFalso(_ => HttpFalso.Texto("{}")), "c=1");
        await Assert.ThrowsAnyAsync<OperationCanceledException>(() => servicio.ConsultarAsync("S1", ct: cts.Token));
    }
}
