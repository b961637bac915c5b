/*
 * Unit and controller tests for the landing-page service and its controller. Most service checks
 * build the real service over a configuration that has no connection string, so a check passes
 * only if the code returns before it needs the database. Private helpers are reached by name
 * through Privados. The controller test drives authorization through claims from Usuarios and
 * records what reaches a hand-written fake service.
 */
using EnlaceComercialPro.Modulos.Marketing.Controllers;
using EnlaceComercialPro.Modulos.Marketing.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Tests.Marketing;

public class LandingsTests
{
    /// <summary>The program's master connection over settings with no connection string.</summary>
    private static LandingPageService SinBase() =>
        new(new ConexionMaestra(new ConfigurationBuilder().Build()));

    /// <summary>
    /// Slugs are lower-cased, accents are stripped and runs of other characters become single
    /// hyphens, trimmed at both ends; a name with nothing usable left falls back to "formulario".
    /// </summary>
    [Theory]
    [InlineData("Hola Mundo Compra ya!!", "hola-mundo-compra-ya")]
    [InlineData(" ¡Canción de Otoño! ", "cancion-de-otono")]
    [InlineData("!!!", "formulario")]
    public void Slug_MinusculasSinAcentosConGuiones(string nombre, string slug)
        => Assert.Equal(slug, SinBase().Slugify(nombre));

    [Fact]
    public void Slug_SeCortaEn120SinGuionFinal()
    {
        // The input is 119 'a', a space and 'b', so the slug would be 121 characters; cutting at
        // 120 leaves a trailing hyphen, which is then dropped, leaving 119 'a'.
        var s = SinBase().Slugify(new string('a', 119) + " b");
        Assert.Equal(new string('a', 119), s);
    }

    /// <summary>
    /// Only a trimmed local path or an http(s) URL survives; protocol-relative "//", the "/\" form
    /// and javascript: or data: schemes all come back null.
    /// </summary>
    [Theory]
    [InlineData("/gracias", "/gracias")]
    [InlineData(" https://ejemplo.mx/ok ", "https://ejemplo.mx/ok")]
    [InlineData("//otro.host/x", null)]
    [InlineData("/\\otro.host", null)]
    [InlineData("javascript:alert(1)", null)]
    [InlineData("data:text/html,hola", null)]
    public void Gracias_SoloRutaLocalOHttp(string url, string? esperado)
        => Assert.Equal(esperado, Privados.Llamar<string?>(typeof(LandingPageService), "ValidarUrlGracias", url));

    [Fact]
    public void Publicar_HtmlYCssSinCodigoActivo()
    {
        // Event attributes such as onclick are removed along with whole script and iframe elements
        // and their content, while the class attribute and the text are kept.
        var html = LandingPageService.SanitizarHtmlPublico("<div class=\"hero\" onclick=\"x()\">Hola<script>alert(1)</script><iframe src=\"x\"></iframe></div>");
        Assert.Equal("<div class=\"hero\">Hola</div>", html);

        var css = LandingPageService.SanitizarCssPublico(".a{background:url(javascript:alert(1));width:expression(alert(2));behavior:url(x.htc)}");
        Assert.DoesNotContain("javascript", css);
        Assert.DoesNotContain("expression", css);
        Assert.DoesNotContain("behavior", css);
        Assert.Null(LandingPageService.SanitizarHtmlPublico(null!));
    }

    [Fact]
    public async Task Guardar_SinNombreSeRechazaAntesDeAbrirLaBase()
    {
        // With a blank name the save must fail with id 0 and an error naming the field, proving
        // validation runs before any connection is attempted.
        var (ok, error, id) = await SinBase().GuardarAsync(new LandingPage { Nombre = " ", Slug = "x" }, "E1", "ana");
        Assert.False(ok);
        Assert.Equal(0, id);
        Assert.Contains("nombre", error);
    }

    [Fact]
    public async Task Controlador_EscribirExigeLaFuncionDeLandings()
    {
        // One fake is shared by all three controllers, so its lists collect calls from each;
        // forbidden calls never reach it, which is why Eliminadas ends up holding only 4.
        var svc = new LandingsFalsas();
        // A seller holding only the campaigns permission is refused both write actions.
        var sinFuncion = Usuarios.Preparar(new LandingsController(svc), Usuarios.Con("Vendedor", "CrmConfiguracion.Campanas"));
        Assert.IsType<ForbidResult>(await sinFuncion.Guardar(new LandingPage { Nombre = "Promo" }));
        Assert.IsType<ForbidResult>(await sinFuncion.Eliminar(3));

        var conFuncion = Usuarios.Preparar(new LandingsController(svc), Usuarios.Con("Vendedor", "CrmConfiguracion.Campanas, CrmConfiguracion.Landings"));
        Assert.IsType<BadRequestObjectResult>(await conFuncion.Guardar(new LandingPage { Nombre = "" }));
        // Passing null as the second argument still reaches the service as a publish request,
        // recorded as (3, true).
        Assert.IsType<JsonResult>(await conFuncion.Publicar(3, null!));
        Assert.Equal(new[] { (3, true) }, svc.Publicadas);

        // The administrator role deletes with no permissions claim at all.
        var admin = Usuarios.Preparar(new LandingsController(svc), Usuarios.Con("Administrador"));
        Assert.IsType<JsonResult>(await admin.Eliminar(4));
        Assert.Equal(new[] { 4 }, svc.Eliminadas);
    }

    /// <summary>
    /// Only publishing and deleting are recorded; reads return empty or null, saves always succeed
    /// with id 1 and Slugify returns its input unchanged.
    /// </summary>
    private sealed class LandingsFalsas : ILandingPageService
    {
        public List<(int, bool)> Publicadas { get; } = new();
        public List<int> Eliminadas { get; } = new();
        public Task<IReadOnlyList<LandingPage>> ListarAsync(string? empresa) => Task.FromResult<IReadOnlyList<LandingPage>>(new List<LandingPage>());
        public Task<LandingPage?> GetAsync(int id, string? empresa) => Task.FromResult<LandingPage?>(null);
        public Task<LandingPage?> GetBySlugPublicoAsync(string slug) => Task.FromResult<LandingPage?>(null);
        public Task<(bool ok, string error, int id)> GuardarAsync(LandingPage lp, string? empresa, string usuario) => Task.FromResult((true, "", 1));
        public Task EliminarAsync(int id, string? empresa) { Eliminadas.Add(id); return Task.CompletedTask; }
        public Task PublicarAsync(int id, string? empresa, bool publicar) { Publicadas.Add((id, publicar)); return Task.CompletedTask; }
        public Task<bool> GuardarDisenoAsync(int id, string empresa, string html, string css) => Task.FromResult(true);
        public Task IncVistaAsync(int id) => Task.CompletedTask;
        public Task IncLeadAsync(int id) => Task.CompletedTask;
        public string Slugify(string s) => s;
    }
}
