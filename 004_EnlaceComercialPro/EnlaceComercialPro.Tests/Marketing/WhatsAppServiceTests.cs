/*
 * Tests the WhatsApp sender against a fake HTTP handler that captures the outgoing request.
 * Settings come from an in-memory configuration, so each case can vary the phone-number id and
 * token. The checks cover the Graph API URL, the bearer header, the JSON body, and the cases that
 * must return false with or without calling out.
 */
using System.Net;
using EnlaceComercialPro.Services;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Marketing;

public class WhatsAppServiceTests
{
    [Fact]
    public async Task Plantilla_VaAlNumeroConfiguradoConElTokenYLosParametros()
    {
        var meta = new MetaFalsa();
        // The token is read from WhatsAppSettings:Token here and from WhatsApp:AccessToken below,
        // so either key supplies it.
        var wa = Servicio(meta, new() { ["WhatsApp:PhoneNumberId"] = "5511", ["WhatsAppSettings:Token"] = "tok" });

        // A null template parameter is sent as empty text, as the body check below shows.
        Assert.True(await wa.SendTemplateMessageAsync("+5215512345678", "promo_mayo", "es_MX", new[] { "Ana", null! }));

        Assert.Equal("https://graph.facebook.com/v17.0/5511/messages", meta.Url);
        Assert.Equal("Bearer tok", meta.Autorizacion);
        // The leading "+" is removed from the recipient.
        Assert.Contains("\"to\":\"5215512345678\"", meta.Cuerpo);
        Assert.Contains("\"name\":\"promo_mayo\"", meta.Cuerpo);
        Assert.Contains("[{\"type\":\"text\",\"text\":\"Ana\"},{\"type\":\"text\",\"text\":\"\"}]", meta.Cuerpo);
    }

    [Fact]
    public async Task SinTokenOSinPlantilla_NoLlamaAMeta()
    {
        var meta = new MetaFalsa();
        // A missing token or a blank template name returns false before any request, which is why
        // the captured URL is still null afterwards.
        Assert.False(await Servicio(meta, new() { ["WhatsApp:PhoneNumberId"] = "5511" }).SendTemplateMessageAsync("521", "promo"));
        Assert.False(await Servicio(meta, new() { ["WhatsApp:PhoneNumberId"] = "5511", ["WhatsApp:AccessToken"] = "tok" }).SendTemplateMessageAsync("521", " "));
        Assert.Null(meta.Url);

        // A 400 reply turns into false even though the request was actually sent.
        meta.Estado = HttpStatusCode.BadRequest;
        Assert.False(await Servicio(meta, new() { ["WhatsApp:PhoneNumberId"] = "5511", ["WhatsApp:AccessToken"] = "tok" }).SendTextMessageAsync("521", "hola"));
        Assert.NotNull(meta.Url);
    }

    private static WhatsAppService Servicio(MetaFalsa meta, Dictionary<string, string?> valores) =>
        new(new ConfigurationBuilder().AddInMemoryCollection(valores).Build(), NullLogger<WhatsAppService>.Instance,
            new HttpClient(meta), new EmpresaFalsa());

    /// <summary>
    /// Keeps only the last request's URL, authorization header and body, and answers with the
    /// configured status and a single message id.
    /// </summary>
    private sealed class MetaFalsa : HttpMessageHandler
    {
        public string? Url, Autorizacion, Cuerpo;
        public HttpStatusCode Estado = HttpStatusCode.OK;

        protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken ct)
        {
            Url = request.RequestUri!.ToString();
            Autorizacion = request.Headers.Authorization?.ToString();
            Cuerpo = await request.Content!.ReadAsStringAsync(ct);
            return new HttpResponseMessage(Estado) { Content = new StringContent("{\"messages\":[{\"id\":\"wamid.1\"}]}") };
        }
    }

    /// <summary>
    /// Every value is an empty string.
    /// </summary>
    private sealed class EmpresaFalsa : ICompanyContext
    {
        public string ConnectionString => "";
        public string EmpresaActual => "";
        public string GetConnectionStringFor(string empresaId) => "";
    }
}
