/*
 * Small rule checks in three groups. Webhook signatures must match the exact body and a configured
 * secret. Permission tokens are judged internal-only by their first segment. The navigation filter
 * tells a browser page load from a fetch by the Accept header.
 */
using System.Security.Cryptography;
using System.Text;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Core;

public class WhatsAppWebhookSecurityTests
{
    private static IConfiguration Config(string? secreto) => new ConfigurationBuilder()
        .AddInMemoryCollection(new Dictionary<string, string?> { ["WHATSAPP_APP_SECRET"] = secreto }).Build();

    private static HttpRequest Peticion(string firma)
    {
        var ctx = new DefaultHttpContext();
        ctx.Request.Headers["X-Hub-Signature-256"] = firma;
        return ctx.Request;
    }

    /// <summary>
    /// Rebuilds the header the way the sender does: "sha256=" followed by the lowercase hex
    /// HMAC-SHA256 of the body, keyed with the secret.
    /// </summary>
    private static string Firma(string secreto, string cuerpo)
        => "sha256=" + Convert.ToHexString(HMACSHA256.HashData(Encoding.UTF8.GetBytes(secreto), Encoding.UTF8.GetBytes(cuerpo))).ToLowerInvariant();

    [Fact]
    public void SoloPasaElCuerpoQueFirmoElSecreto()
    {
        var firma = Firma("s3creto", "{\"a\":1}");
        Assert.True(WhatsAppWebhookSecurity.VerifyMetaSignature(Config("s3creto"), Peticion(firma), "{\"a\":1}", NullLogger.Instance));
        // The same signature over a changed body must fail, which shows the signature covers the
        // exact body text.
        Assert.False(WhatsAppWebhookSecurity.VerifyMetaSignature(Config("s3creto"), Peticion(firma), "{\"a\":2}", NullLogger.Instance));
        // A header that is not valid hex is answered with false rather than an exception.
        Assert.False(WhatsAppWebhookSecurity.VerifyMetaSignature(Config("s3creto"), Peticion("sha256=zz"), "{\"a\":1}", NullLogger.Instance));
    }

    /// <summary>
    /// With the secret missing from configuration, the check fails whatever signature the request
    /// carries.
    /// </summary>
    [Fact]
    public void SinSecretoConfiguradoSeRechaza()
        => Assert.False(WhatsAppWebhookSecurity.VerifyMetaSignature(Config(null), Peticion(Firma("", "x")), "x", NullLogger.Instance));
}

public class PermisosCatalogoTests
{
    [Fact]
    public void UnTokenEsInternoPorSuPrimerSegmento()
    {
        Assert.True(PermisosCatalogo.EsSoloInterno("Administrador.Usuarios"));
        Assert.False(PermisosCatalogo.EsSoloInterno("Login.Pantalla"));
        // An empty token has no segment and is not internal.
        Assert.False(PermisosCatalogo.EsSoloInterno(""));
    }
}

public class ModuloActivoNavegacionTests
{
    private static HttpRequest Peticion(string accept)
    {
        var ctx = new DefaultHttpContext();
        ctx.Request.Method = "GET";
        ctx.Request.Headers["Accept"] = accept;
        return ctx.Request;
    }

    [Fact]
    public void UnaPaginaDelNavegadorEsNavegacionYUnFetchNo()
    {
        Assert.True(EnlaceComercialPro.Filters.ModuloActivoAttribute.EsNavegacion(
            Peticion("text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8")));
        Assert.False(EnlaceComercialPro.Filters.ModuloActivoAttribute.EsNavegacion(Peticion("*/*")));
    }
}
