/*
 * Starts the portal through a shared WebApplicationFactory (PortalHost.Instancia.Fabrica) and
 * checks its behaviour with no database and no license. Requests to "/" must redirect to a setup
 * page that renders. The license page must show the rejection, and the status APIs must answer
 * JSON with a known field. Activation and registration attempts must come back as rejected.
 */
using System.Net;
using System.Text.Json;
using System.Text.RegularExpressions;
using Microsoft.AspNetCore.Mvc.Testing;

namespace EnlaceComercialPro.Tests;

public class ArranqueTests
{
    /// <summary>
    /// Redirects are not followed, so a 302 can be asserted; cookies are kept, so the antiforgery
    /// cookie from a GET travels with the later POST.
    /// </summary>
    private static HttpClient Cliente() => PortalHost.Instancia.Fabrica.CreateClient(
        new WebApplicationFactoryClientOptions { AllowAutoRedirect = false, HandleCookies = true });

    [Fact]
    public async Task Inicio_SinBaseDeDatos_RedirigeAlSetupYLaPaginaSeMuestra()
    {
        var cliente = Cliente();
        var r = await cliente.GetAsync("/");
        Assert.Equal(HttpStatusCode.Redirect, r.StatusCode);
        var destino = r.Headers.Location!.OriginalString;
        // Either setup page is accepted as the redirect target.
        Assert.Contains(destino, new[] { "/Plataforma/ConectarMigracion", "/AdminLicencia" });

        var pagina = await cliente.GetAsync(destino);
        Assert.Equal(HttpStatusCode.OK, pagina.StatusCode);
        Assert.Contains("<h1>", await pagina.Content.ReadAsStringAsync());
    }

    [Fact]
    public async Task PaginaDeLicencia_MuestraElRechazoDelServidor()
    {
        var html = await Cliente().GetStringAsync("/AdminLicencia");
        Assert.Contains("no tiene licencia en este servidor", html);
        // Decoding first means the accented text matches whether or not the page encodes it as
        // entities.
        Assert.Contains("Licencia válida: <strong id=\"valida\">No", WebUtility.HtmlDecode(html));
    }

    [Theory]
    [InlineData("/api/setup/status", "setup")]
    [InlineData("/api/sistema/estado", "conectado")]
    public async Task ApisDeEstado_RespondenJson(string ruta, string campo)
    {
        var r = await Cliente().GetAsync(ruta);
        Assert.Equal(HttpStatusCode.OK, r.StatusCode);
        Assert.Equal("application/json", r.Content.Headers.ContentType!.MediaType);
        using var json = JsonDocument.Parse(await r.Content.ReadAsStringAsync());
        // Only the field's presence is checked, not its value.
        Assert.True(json.RootElement.TryGetProperty(campo, out _));
    }

    [Fact]
    public async Task Activacion_ConCualquierClave_EsRechazada()
    {
        var cliente = Cliente();
        var formulario = await cliente.GetStringAsync("/AdminLicencia");
        // Reads the hidden antiforgery token from the form. It only works on the same client,
        // because the matching cookie was stored by the GET.
        var token = Regex.Match(formulario, "name=\"__RequestVerificationToken\" type=\"hidden\" value=\"([^\"]+)\"").Groups[1].Value;

        var r = await cliente.PostAsync("/AdminLicencia/Activar", new FormUrlEncodedContent(new Dictionary<string, string>
        {
            ["clave"] = "ABCD-EFGH-1234",
            ["__RequestVerificationToken"] = token,
        }));

        var html = WebUtility.HtmlDecode(await r.Content.ReadAsStringAsync());
        Assert.Equal(HttpStatusCode.OK, r.StatusCode);
        // The message repeats the key with its dashes removed: "ABCD-EFGH-1234" becomes
        // "ABCDEFGH1234".
        Assert.Contains("Rechazada — La clave ABCDEFGH1234 no es válida", html);
    }
}

public class RegistroLicenciaTests
{
    [Fact]
    public async Task Registro_EsRechazadoPorElServidorDeLicencias()
    {
        // A default client is enough here, because the JSON endpoint is posted to directly with no
        // redirect or form token.
        var cliente = PortalHost.Instancia.Fabrica.CreateClient();
        var r = await cliente.PostAsync("/api/license/registro", new StringContent(
            "{\"rfc\":\"XAXX010101000\",\"razonSocial\":\"Prueba\",\"nombre\":\"Ana\",\"correo\":\"a@b.mx\",\"celular\":\"5512345678\"}",
            System.Text.Encoding.UTF8, "application/json"));

        // Rejection comes back as 200 with valida false, not as an error status.
        Assert.Equal(HttpStatusCode.OK, r.StatusCode);
        using var json = JsonDocument.Parse(await r.Content.ReadAsStringAsync());
        Assert.False(json.RootElement.GetProperty("valida").GetBoolean());
        // The message echoes the submitted RFC.
        Assert.Equal("El RFC XAXX010101000 no se puede registrar en este servidor.", json.RootElement.GetProperty("mensaje").GetString());
    }
}
