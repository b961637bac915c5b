/*
 * Tests outbound webhook delivery, its retry schedule and the controller that edits webhooks.
 * Captura is both the client factory and the message handler. It records the client name, the
 * request and its body, and answers 200 without leaving the process.
 */
using System.Net;
using System.Security.Claims;
using System.Security.Cryptography;
using System.Text;
using EnlaceComercialPro.Modulos.Crm.Controllers;
using EnlaceComercialPro.Modulos.Crm.Servicios.Webhooks;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>Outbound webhooks, signed with the webhook's secret, and who may change them.</summary>
public class WebhooksTests
{
    private sealed class Captura : HttpMessageHandler, IHttpClientFactory
    {
        public HttpRequestMessage? Peticion;
        public string? Cuerpo, Cliente;
        /// <summary>
        /// The client wraps this handler with disposeHandler false, so disposing the client leaves
        /// the capture and its recorded request intact.
        /// </summary>
        public HttpClient CreateClient(string name) { Cliente = name; return new(this, false); }
        protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken ct)
        {
            Peticion = request;
            Cuerpo = await request.Content!.ReadAsStringAsync(ct);
            return new HttpResponseMessage(HttpStatusCode.OK);
        }
    }

    [Fact]
    public async Task Enviar_FirmaElCuerpoConHmacDelSecreto()
    {
        var http = new Captura();
        // EnviarAsync runs here with only the client factory supplied, and the other dependencies
        // are null.
        var svc = new WebhooksService(null!, http, null!);

        var (ok, status, _) = await svc.EnviarAsync("https://destino.example/hook", "s3creto", "contacto.creado", "{\"a\":1}");

        using var h = new HMACSHA256(Encoding.UTF8.GetBytes("s3creto"));
        // The expected signature is the HMAC-SHA256 of the UTF-8 body keyed with the UTF-8 secret.
        // It is written as lower-case hex with sha256= in front.
        var esperada = "sha256=" + Convert.ToHexString(h.ComputeHash(Encoding.UTF8.GetBytes("{\"a\":1}"))).ToLowerInvariant();
        Assert.True(ok);
        Assert.Equal(200, status);
        Assert.Equal(esperada, http.Peticion!.Headers.GetValues("X-Crm-Firma").Single());
        Assert.Equal("contacto.creado", http.Peticion.Headers.GetValues("X-Crm-Evento").Single());
        // The client registered with the SSRF guard (Arranque.AgregarCrm) is named after the service.
        Assert.Equal(nameof(WebhooksService), http.Cliente);
    }

    [Theory]
    [InlineData("http://destino.example/hook")]
    [InlineData("https://destino.example:8443/hook")]
    public async Task Enviar_SoloHttpsEnElPuerto443(string url)
    {
        var http = new Captura();
        // Plain http and a non-default port are both refused before any request is sent, with a
        // message that begins URL no permitida.
        var (ok, _, mensaje) = await new WebhooksService(null!, http, null!).EnviarAsync(url, null, "prueba", "{}");

        Assert.False(ok);
        Assert.StartsWith("URL no permitida", mensaje);
        Assert.Null(http.Peticion);
    }

    [Fact]
    public void Reintentos_EsperanCadaVezMas_YElSextoEsDefinitivo()
    {
        // Attempt 3 is not final and schedules the next try about 15 minutes ahead of the local
        // clock. The check allows 14 to 15 minutes to absorb time spent in the call. Attempt 6 is
        // final.
        var (def3, prox3) = WebhooksService.CalcularReintento(3);
        var (def6, _) = WebhooksService.CalcularReintento(6);

        Assert.False(def3);
        Assert.InRange(prox3 - DateTime.Now, TimeSpan.FromMinutes(14), TimeSpan.FromMinutes(15));
        Assert.True(def6);
    }

    private static WebhooksController Controlador(params Claim[] claims)
        => new(null!) { ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity(claims, "prueba")) } } };

    [Fact]
    public async Task Guardar_SinPermisoDeEscritura_SeNiega_YConPermisoSeExigeHttps()
    {
        var sinPermiso = await Controlador(new Claim(ClaimTypes.Name, "ana")).Guardar(new WebhookDto { Nombre = "n", Url = "https://x.example" });
        // The permission list has a space after the comma, and the check still accepts it. With
        // that permission, the http URL is refused with a 400.
        var conPermiso = await Controlador(new Claim(ClaimTypes.Name, "ana"), new Claim("permisos", "CRM.Pipeline, CrmConfiguracion.Webhooks"))
            .Guardar(new WebhookDto { Nombre = "n", Url = "http://x.example" });

        Assert.IsType<ForbidResult>(sinPermiso);
        Assert.IsType<BadRequestObjectResult>(conPermiso);
    }
}
