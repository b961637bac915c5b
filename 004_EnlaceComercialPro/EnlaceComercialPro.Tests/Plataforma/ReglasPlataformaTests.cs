/*
 * Unit tests for the platform module's static rule helpers and two of its controllers. Each fact
 * calls one helper or action with chosen inputs and asserts on the result. The logo tests take the
 * real logo service from the shared PortalHost instance and pair it with a stub company context
 * whose current company is fixed for each test. One test writes a temporary file and deletes it in
 * a finally block.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Plataforma.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>Backup, active-company and external-access rules, the AI-usage summary's error path and the company logo.</summary>
public class ReglasPlataformaTests
{
    [Fact]
    public async Task ResumenIaSinConexionResponde500SinDetalle()
    {
        // The controller gets an empty configuration, and the test expects Resumen to answer with
        // an ObjectResult carrying status 500.
        var c = new IaUsageController(new ConfigurationBuilder().Build(), NullLogger<IaUsageController>.Instance);
        var r = Assert.IsType<ObjectResult>(await c.Resumen(30));
        Assert.Equal(500, r.StatusCode);
        // The body is serialized to JSON and only its ok flag is read, so its other fields can
        // change without breaking the test.
        Assert.False(JsonSerializer.SerializeToElement(r.Value).GetProperty("ok").GetBoolean());
    }

    [Fact]
    public void RespaldosAcotanRetencionYValidanHora()
    {
        // Retention is clamped: 0 comes back as 2 and 120 as 90, which pins both bounds.
        Assert.Equal(2, ReglasRespaldos.Retencion(0));
        Assert.Equal(90, ReglasRespaldos.Retencion(120));
        Assert.True(ReglasRespaldos.Encendido("1"));
        Assert.False(ReglasRespaldos.Encendido("0"));
    }

    [Fact]
    public void CambioFisicoSeNiegaConVariasEmpresasEnElPool()
    {
        // The first argument is the count the test name calls companies in the pool. A non-null
        // result is a rejection: 2 with true is refused, 1 with true is allowed, and 1 with false
        // is refused.
        Assert.NotNull(ReglasEmpresaActiva.RechazoCambioFisico(2, true, "ana"));
        Assert.Null(ReglasEmpresaActiva.RechazoCambioFisico(1, true, "ana"));
        Assert.NotNull(ReglasEmpresaActiva.RechazoCambioFisico(1, false, "ana"));
    }

    [Fact]
    public void PermisosDeClienteEmpiezanPorAccesoYQuitanInternos()
    {
        // Traced: "x, X,,Administrador,y" is trimmed, the repeated X is dropped regardless of
        // case, the empty entry and Administrador are removed, and Acceso is put first, giving
        // Acceso,x,y.
        var p = ReglasAccesoExterno.PermisosCliente("x, X,,Administrador,y").Split(',');
        Assert.Equal(new[] { EnlaceComercialPro.Services.PermisosCatalogo.Acceso, "x", "y" }, p);
        Assert.Equal(new[] { "Administrador" }, ReglasAccesoExterno.TokensInternos("x,Administrador"));
    }

    /// <summary>
    /// Stub company context: only EmpresaActual carries a value, and both connection strings are
    /// empty.
    /// </summary>
    private sealed class Empresa(string actual) : EnlaceComercialPro.Services.ICompanyContext
    {
        public string ConnectionString => "";
        public string EmpresaActual => actual;
        public string GetConnectionStringFor(string empresaId) => "";
    }

    /// <summary>
    /// Combines the host's real logo service with the stub, so each test chooses the current
    /// company.
    /// </summary>
    private static EmpresaLogoController Logos(string empresa) => new(
        PortalHost.Instancia.Fabrica.Services.GetRequiredService<EnlaceComercialPro.Services.ILogoAssetService>(),
        new Empresa(empresa), NullLogger<EmpresaLogoController>.Instance);

    [Fact]
    public void EmpresaSinLogoRedirigeAlGenerico()
        => Assert.Equal("/img/logo_empresa.png", Assert.IsType<RedirectResult>(Logos("SIN_LOGO_PRUEBA").Logo()).Url);

    [Fact]
    public async Task QuitarLogoSinEmpresaSeRechaza()
        => Assert.IsType<BadRequestObjectResult>(await Logos("").Quitar());

    [Fact]
    public void LogoWebpOAvifConSuCabeceraSeAcepta()
    {
        var f = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".webp");
        // EsImagenSegura reads from a path, so the RIFF/WEBP header bytes are written to a real
        // temporary file first.
        File.WriteAllBytes(f, "RIFF\0\0\0\0WEBPVP8 "u8.ToArray());
        try { Assert.True(LogoEmpresaBritevex.EsImagenSegura(f)); } finally { File.Delete(f); }
        // For .avif the check takes the extension, a size and the leading bytes, which here hold
        // an ftyp box with the avif brand.
        Assert.True(ReglasEmpresaActiva.EsImagenPermitida(".avif", 100, "\0\0\0 ftypavif"u8));
    }

    [Fact]
    public void CredencialesDeMercadoPagoSeValidanSoloSiSeCapturan()
    {
        // "abc" fails the access-token format check, while the bullet string counts as not
        // captured and returns null.
        var r = ReglasConfiguracion.ValidarCredenciales(new EnlaceComercialPro.Modulos.Plataforma.Modelos.CredencialesRequest { MercadoPagoAccessToken = "abc" });
        Assert.Equal(ErroresCredenciales.MpAccessTokenFormato, r?.Mensaje);
        Assert.Null(ReglasConfiguracion.ValidarCredenciales(new EnlaceComercialPro.Modulos.Plataforma.Modelos.CredencialesRequest { MercadoPagoAccessToken = "••••" }));
        // A notification URL with the http scheme is answered with MpNotificationUrlInvalida.
        var u = ReglasConfiguracion.ValidarCredenciales(new EnlaceComercialPro.Modulos.Plataforma.Modelos.CredencialesRequest { MercadoPagoNotificationUrl = "http://x.mx/api/mercadopago/webhook" });
        Assert.Equal(ErroresCredenciales.MpNotificationUrlInvalida, u?.Mensaje);
    }

    [Fact]
    public void ArranqueConHttpsSeFuerzaALaUrlHttpDelPortal()
        => Assert.Equal(ReglasArranquePrevio.UrlHttpForzada, ReglasArranquePrevio.UrlsForzadas("https://0.0.0.0:7443"));

    [Fact]
    public void LoopbackIPv4MapeadoEsLocalComoElLoopbackIPv4()
        => Assert.True(ReglasCanalizacion.EsRedPrivadaOLoopback(System.Net.IPAddress.Parse("::ffff:127.0.0.2")));
}
