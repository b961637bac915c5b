/*
 * Exercises several platform services and controllers resolved from the program's container: saved
 * pinned tabs, the internet-access switch, remote-desktop sessions, off-site backup, remote
 * access, the edge block cleanup, the AI wrapper and the role rules. Controlador builds a
 * controller whose user is authenticated only when claims are given. Most tests assert a refusal
 * that comes before any outside bridge or database. The block cleanup and AI tests use small local
 * implementations of the service interfaces to observe what the real wrappers do.
 */
using System.Net;
using System.Security.Claims;
using ClaimTypes = System.Security.Claims.ClaimTypes;
using EnlaceComercialPro.Modulos.Plataforma.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.EscritorioRemoto;
using EnlaceComercialPro.Services.Seguridad;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging.Abstractions;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>Pinned tabs, the internet switch, remote desktop, off-site backup and the role rules, through the program's container.</summary>
public class PlataformaEnContenedorTests
{
    private static IServiceProvider Programa => PortalHost.Instancia.Fabrica.Services;

    /// <summary>
    /// With zero claims the user is anonymous, which several tests below rely on to get a refusal.
    /// The empty route data and descriptor give the ControllerContext objects rather than null.
    /// </summary>
    private static T Controlador<T>(IServiceProvider sp, params Claim[] claims) where T : ControllerBase
    {
        var http = new DefaultHttpContext { RequestServices = sp };
        http.Connection.RemoteIpAddress = IPAddress.Loopback;
        http.User = new ClaimsPrincipal(new ClaimsIdentity(claims, claims.Length == 0 ? null : "prueba"));
        var c = ActivatorUtilities.CreateInstance<T>(sp);
        c.ControllerContext = new ControllerContext(new ActionContext(http, new Microsoft.AspNetCore.Routing.RouteData(), new Microsoft.AspNetCore.Mvc.Controllers.ControllerActionDescriptor()));
        return c;
    }

    [Fact]
    public void Pestanas_guardadas_se_leen_de_vuelta_limpias_y_sin_repetir()
    {
        // Three entries: a valid one whose title has markup and whose icon contains a space, a
        // duplicate URL, and a javascript: URL.
        var cfg = new PestanasFijas.Config(false, [
            new("https://x/ventas", "<b>Ventas</b>", "mi icono"),
            new("https://x/ventas", "Otra", "i"),
            new("javascript:alert(1)", "Mala", "i")]);

        // Round-trips through the stored form, so both the writer and the reader are exercised.
        var leida = PestanasFijasServicio.Interpretar(PestanasFijasServicio.Serializar(cfg));

        Assert.False(leida.Inicio);
        // Only one tab survives, because the duplicate URL and the javascript: entry are dropped.
        var p = Assert.Single(leida.Lista);
        // The angle brackets are stripped from the title, and the icon text comes back as the
        // exact value shown.
        Assert.Equal(("https://x/ventas", "bVentas/b", "$BI:17575"), (p.U, p.T, p.I));
    }

    [Fact]
    public async Task Pestanas_sin_usuario_no_se_guardan()
    {
        using var scope = Programa.CreateScope();
        var c = Controlador<PestanasFijasController>(scope.ServiceProvider);
        // With no claims there is no user to save against, so the controller answers BadRequest.
        Assert.IsType<BadRequestObjectResult>(await c.Guardar(new PestanasFijasController.GuardarDto()));
    }

    [Theory]
    [InlineData("reiniciar", "s1", "Acción no soportada: REINICIAR.")]
    [InlineData("allow", " ", "Debes indicar un subdominio (sXXXXXXXX).")]
    public async Task Acceso_internet_rechaza_la_peticion_invalida_sin_llamar_al_puente(string accion, string sub, string error)
    {
        using var scope = Programa.CreateScope();
        var svc = scope.ServiceProvider.GetRequiredService<AccesoInternetServicio>();
        // The result is a tuple of JSON and error text. A refusal leaves json null and fills err,
        // with nothing sent to the bridge.
        var (json, err) = await svc.EjecutarAsync(new PeticionAccesoInternet { Accion = accion, Sub = sub }, "ana", null);
        Assert.Null(json);
        Assert.Equal(error, err);
    }

    [Fact]
    public async Task Escritorio_remoto_solo_lo_finaliza_su_tecnico_o_un_admin()
    {
        using var scope = Programa.CreateScope();
        var svc = scope.ServiceProvider.GetRequiredService<EscritorioRemotoServicio>();
        var sid = Guid.NewGuid().ToString("N");
        // Registers a session owned by one technician with a five-minute lifetime. Finishing it
        // marks it revoked in RoomRegistry.
        SesionesRd.Registrar(sid, "ana", TimeSpan.FromMinutes(5));

        // A different non-admin user cannot finish the session, and it stays unrevoked.
        Assert.False(await svc.FinalizarAsync(sid, "beto", esAdmin: false));
        Assert.False(RoomRegistry.EstaRevocado(sid));
        // The owner is matched without regard to case, so the upper-cased name still succeeds.
        Assert.True(await svc.FinalizarAsync(sid, "ANA", esAdmin: false));
        Assert.True(RoomRegistry.EstaRevocado(sid));
    }

    [Fact]
    public void Escritorio_remoto_rechaza_la_descarga_con_token_invalido()
    {
        using var scope = Programa.CreateScope();
        var svc = scope.ServiceProvider.GetRequiredService<EscritorioRemotoServicio>();
        // A malformed token returns the error text, status 400 and no file path.
        Assert.Equal(("token inválido", 400, (string?)null), svc.PrepararDescarga("no-es-un-token"));
    }

    [Fact]
    public async Task Respaldo_offsite_rechaza_estado_desconocido_y_passphrase_corta()
    {
        using var scope = Programa.CreateScope();
        var c = Controlador<BackupOffsiteController>(scope.ServiceProvider, new Claim(ClaimTypes.Name, "ana"), new Claim(ClaimTypes.Role, "Admin"));

        // An unknown state returns an HTML page with the error text instead of a JSON error.
        var html = Assert.IsType<ContentResult>(await c.Callback("codigo", "ABCDEF", null!));
        Assert.Contains("Sesión de conexión inválida o vencida", html.Content);
        // A five-character passphrase is too short and is refused with BadRequest.
        Assert.IsType<BadRequestObjectResult>(await c.SetPassphrase("corta"));
    }

    [Fact]
    public async Task Acceso_remoto_rechaza_ip_sin_lista_token_mal_formado_y_dominios_faltantes()
    {
        using var scope = Programa.CreateScope();
        var svc = scope.ServiceProvider.GetRequiredService<AccesoRemotoServicio>();

        // The delegate reports that the address is on no allow list, so even loopback is refused.
        Assert.False(svc.IpAutorizada("127.0.0.1", _ => false));
        // A three-character token fails the token format, producing status 400 and the shared
        // MsgTokenInvalido text.
        var r = await svc.InstalarAsync(new CloudflareTokenRequest { Token = "abc" }, null);
        Assert.Equal(400, r.Estado);
        Assert.Equal(ReglasAccesoRemoto.MsgTokenInvalido, System.Text.Json.JsonSerializer.SerializeToElement(r.Cuerpo).GetProperty("error").GetString());
        // An empty domains request is refused with 400.
        Assert.Equal(400, svc.GuardarDominios(new DominiosRequest(), "ana").Estado);
    }

    /// <summary>
    /// Signals the first purge through Purgado. Habilitado returning true lets the cleanup service
    /// do its work.
    /// </summary>
    private sealed class BloqueosFalsos : ICloudflareBlockService
    {
        public readonly TaskCompletionSource Purgado = new();
        public bool Habilitado => true;
        public Task BloquearAsync(string ipKey, string sig, int banSeg) => Task.CompletedTask;
        /// <summary>
        /// TrySetResult does not throw on later purges, even though the source has already
        /// completed.
        /// </summary>
        public Task<int> PurgarExpiradasAsync() { Purgado.TrySetResult(); return Task.FromResult(2); }
    }

    [Fact]
    public async Task Limpieza_de_bloqueos_del_borde_corre_con_el_programa_y_purga_al_arrancar()
    {
        // The cleanup must be registered among the program's hosted services.
        Assert.Contains(Programa.GetServices<IHostedService>(), s => s is CloudflareBlockCleanupService);

        var falso = new BloqueosFalsos();
        var tarea = new CloudflareBlockCleanupService(falso, NullLogger<CloudflareBlockCleanupService>.Instance);
        // Starting the service must lead to a purge. The wait fails the test if none happens
        // within five seconds.
        await tarea.StartAsync(default);
        await falso.Purgado.Task.WaitAsync(TimeSpan.FromSeconds(5));
        await tarea.StopAsync(default);
    }

    /// <summary>
    /// Returns the given text, or fails with TimeoutException when that text is null. The vision
    /// call reuses the same path.
    /// </summary>
    private sealed class IaFija(string? respuesta) : IAIService
    {
        public Task<string> GetCompletionAsync(string prompt, string? systemPrompt = null)
            => respuesta == null ? Task.FromException<string>(new TimeoutException()) : Task.FromResult(respuesta);
        public Task<T> GetStructuredCompletionAsync<T>(string prompt, string? systemPrompt = null) => throw new NotSupportedException();
        public Task<string> GetVisionCompletionAsync(string prompt, byte[] imageBytes, string mimeType, string? systemPrompt = null) => GetCompletionAsync(prompt);
    }

    [Fact]
    public async Task Ia_del_programa_registra_su_uso_sin_cambiar_respuestas_ni_errores()
    {
        using var scope = Programa.CreateScope();
        // The container's IAIService is the ObservedAIService wrapper, and its Origen names groq
        // as the provider.
        var ia = Assert.IsType<ObservedAIService>(scope.ServiceProvider.GetRequiredService<IAIService>());
        Assert.Equal("groq", ia.Origen.Proveedor);

        var cfg = new ConfigurationBuilder().Build();
        // The wrapper returns the inner answer unchanged and lets the inner exception through as
        // the same type.
        Assert.Equal("hola", await new ObservedAIService(new IaFija("hola"), cfg, NullLogger<ObservedAIService>.Instance).GetCompletionAsync("x"));
        await Assert.ThrowsAsync<TimeoutException>(() => new ObservedAIService(new IaFija(null), cfg, NullLogger<ObservedAIService>.Instance).GetVisionCompletionAsync("x", [], "image/png"));
    }

    private sealed class Clasificacion { public string? Categoria { get; set; } }

    [Fact]
    public async Task Groq_sin_clave_no_da_una_respuesta_estructurada_como_valida()
        => Assert.Null(await new GroqService(new HttpClient(), new ConfigurationBuilder().Build(), NullLogger<GroqService>.Instance)
            .GetStructuredCompletionAsync<Clasificacion>("x"));

    [Theory]
    [InlineData(" admin ", true)]
    [InlineData("Visualizador", false)]
    [InlineData("", false)]
    public void Roles_privilegiados_por_nombre_exacto(string rol, bool admin)
        => Assert.Equal(admin, RolesUsuarios.EsAdmin(rol));

    [Fact]
    public void Acceso_internet_lee_el_puerto_de_la_url_y_no_de_la_ip()
        => Assert.Equal(5000, ReglasAccesoInternet.PuertoPortal("http://127.0.0.1:5000"));

    [Fact]
    public void Borrar_el_nombre_de_la_cuenta_maestra_se_rechaza()
        => Assert.Equal("No se puede borrar el nombre de una cuenta de maestro.", RolesUsuarios.ValidarNombreMaestra("maestro", " "));
}
