/*
 * Tests the inbound WhatsApp webhook controller in two parts. The subscription handshake is
 * checked against the configured verify token. Deliveries whose body signature is missing or wrong
 * must be rejected. Each controller gets a fresh context, with its body and signature header taken
 * from the arguments.
 */
using EnlaceComercialPro.Modulos.Crm.Controllers;
using EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppWebhook;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>The inbound WhatsApp webhook — Meta's subscription handshake and the signature on each delivery.</summary>
public class WhatsAppWebhookTests
{
    private static WhatsAppController Controlador(string? cuerpo = null, string? firma = null)
    {
        var cfg = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?>
        {
            ["WHATSAPP_VERIFY_TOKEN"] = "tok-123",
            ["WHATSAPP_APP_SECRET"] = "secreto",
        }).Build();
        // Only configuration and the logger are real. These deliveries are rejected before the
        // other dependencies would be needed.
        var svc = new WhatsAppWebhookServicio(cfg, NullLogger<WhatsAppWebhookServicio>.Instance, null!, null!, null!, null!, null!);
        var http = new DefaultHttpContext();
        http.Request.Body = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(cuerpo ?? ""));
        if (firma != null) http.Request.Headers["X-Hub-Signature-256"] = firma;
        return new WhatsAppController(svc, NullLogger<WhatsAppController>.Instance) { ControllerContext = new ControllerContext { HttpContext = http } };
    }

    [Fact]
    public void Suscripcion_EcoDelRetoSoloConElTokenConfigurado()
    {
        // The challenge is echoed only when the mode is subscribe and the token equals the
        // configured one. A wrong token or another mode gives 401.
        var ok = Assert.IsType<OkObjectResult>(Controlador().VerifyWebhook("subscribe", "reto-9", "tok-123"));

        Assert.Equal("reto-9", ok.Value);
        Assert.IsType<UnauthorizedResult>(Controlador().VerifyWebhook("subscribe", "reto-9", "otro"));
        Assert.IsType<UnauthorizedResult>(Controlador().VerifyWebhook("unsubscribe", "reto-9", "tok-123"));
    }

    [Theory]
    [InlineData(null)]
    [InlineData("sha256=00")]
    public async Task Entrega_SinFirmaValida_Es401(string? firma)
    {
        // A signature with the right prefix but a value that cannot match the body's HMAC under
        // the app secret fails the same way as a missing header.
        var r = await Controlador("{\"object\":\"whatsapp_business_account\",\"entry\":[]}", firma).ReceiveMessage();

        Assert.IsType<UnauthorizedResult>(r);
    }
}
