/*
 * Tests the HMAC seal and the HTML rendering in PolizaPdfService. Servicio builds the service with
 * a recorder repository that returns a fixed policy, plus the SOPORTE_HMAC_SECRET from in-memory
 * config; its other dependencies are null. The rendering test instead supplies recorders for
 * movements, issuer data and logos. It reads the finished HTML from the argument passed to
 * InyectarPieGeneradoPor, because the page goes through that call.
 */
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Soporte;

public class PolizaSelloTests
{
    private static (PolizaPdfService Svc, PolizaSoporte Poliza) Servicio(string secreto)
    {
        var p = new PolizaSoporte { IdPoliza = 5, IdEmpresa = 3, TipoPoliza = "ORO", HorasTotales = 20, FechaInicio = new DateTime(2026, 1, 1), FechaVencimiento = new DateTime(2026, 12, 31), TarifaMensual = 1500m };
        var (repo, r) = Grabadora.Crear<IPolizasRepository>();
        r.Respuestas["GetAsync"] = p;
        var cfg = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?> { ["SOPORTE_HMAC_SECRET"] = secreto }).Build();
        return (new PolizaPdfService(repo, null!, cfg, NullLogger<PolizaPdfService>.Instance, null!, null!, null!), p);
    }

    [Fact]
    public async Task El_sello_de_la_poliza_se_verifica_con_su_propia_clave()
    {
        var (svc, _) = Servicio("clave-uno");
        // ObtenerResumenAsync produces a 16-character seal for policy 5, together with its
        // summary.
        var (ok, sello, resumen) = await svc.ObtenerResumenAsync(5);

        Assert.True(ok);
        Assert.Equal(16, sello.Length);
        Assert.NotNull(resumen);
        Assert.True(await svc.VerificarHmacAsync(5, sello));
        // The test expects a lowercased seal to fail, so the comparison is case-sensitive.
        Assert.False(await svc.VerificarHmacAsync(5, sello.ToLowerInvariant()));
        // The same seal fails under a service built with a different secret, which shows the key
        // is part of the seal.
        Assert.False(await Servicio("clave-dos").Svc.VerificarHmacAsync(5, sello));
    }

    [Fact]
    public async Task El_html_de_la_poliza_se_genera_con_folio_y_movimientos()
    {
        var p = new PolizaSoporte { IdPoliza = 7, Nombre = "Soporte Oro", TipoPoliza = "ORO", FechaInicio = new DateTime(2026, 1, 1), FechaVencimiento = new DateTime(2026, 12, 31) };
        var (repo, r) = Grabadora.Crear<IPolizasRepository>();
        r.Respuestas["GetAsync"] = p;
        var (avanzado, a) = Grabadora.Crear<IPolizasAvanzadoService>();
        a.Respuestas["ListarMovimientosAsync"] = new List<PolizaMovimientoDto> { new() { Tipo = "Consumo", Descripcion = "Visita", Fecha = new DateTime(2026, 2, 3) } };
        var (emisor, e) = Grabadora.Crear<EnlaceComercialPro.Services.IEmisorFiscalService>();
        // An empty EmisorFiscal keeps the issuer lookup from returning Grabadora's default of
        // null.
        e.Respuestas["ObtenerAsync"] = new EnlaceComercialPro.Services.EmisorFiscal();
        var (logos, l) = Grabadora.Crear<EnlaceComercialPro.Services.ILogoAssetService>();
        var cfg = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?> { ["SOPORTE_HMAC_SECRET"] = "clave" }).Build();

        await new PolizaPdfService(repo, avanzado, cfg, NullLogger<PolizaPdfService>.Instance, null!, emisor, logos).RenderHtmlAsync(7);

        var html = (string)l.Llamadas.Single(x => x.Metodo == "InyectarPieGeneradoPor").Args[0]!;
        // The folio is SOPORTE, then the policy type, then the id padded to four digits, so type
        // ORO with id 7 gives SOPORTE-ORO-0007.
        Assert.Contains("N.º SOPORTE-ORO-0007", html);
        Assert.Contains("Visita", html);
    }
}
