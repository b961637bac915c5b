/*
 * Checks the platform services as the program's own container builds them, one scope per test
 * taken from the shared PortalHost. Each test asks one service for one outcome that is settled
 * before any database or bridge work. Most tests resolve their service straight from the scope.
 * Two replace company discovery with Descubrimiento, which always reports the single company
 * "Ventas" on server "srv". Several results are serialized to JSON so that their properties can be
 * read by name whatever the returned object's type.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>The platform services of PlataformaServiceCollectionExtensions, as the program's container builds them.</summary>
public class PlataformaServiciosTests
{
    /// <summary>
    /// Every test in the class shares one host process, so a scope is created per test to keep
    /// scoped services separate.
    /// </summary>
    private static IServiceProvider Programa => PortalHost.Instancia.Fabrica.Services;

    /// <summary>
    /// Fake discovery with a fixed one-item list, so company lookups need no server;
    /// InvalidateCache does nothing because nothing is cached.
    /// </summary>
    private sealed class Descubrimiento : IEmpresaDiscoveryService
    {
        public Task<List<EmpresaInfo>> ListarEmpresasAsync(bool forceRefresh = false, CancellationToken ct = default) =>
            Task.FromResult(new List<EmpresaInfo> { new("Ventas", "Ventas", "", true, "srv") });
        public void InvalidateCache() { }
    }

    [Fact]
    public async Task El_cambio_de_empresa_rechaza_una_base_no_registrada_sin_tocar_el_puente()
    {
        using var scope = Programa.CreateScope();
        // ActivatorUtilities uses the fake discovery for the matching constructor parameter and
        // takes every other dependency from the scope.
        var cambio = ActivatorUtilities.CreateInstance<CambioEmpresaFisicoServicio>(scope.ServiceProvider, new Descubrimiento());

        // "Otra" is not in the fake's list of one company, so the switch must stop at the
        // registration check.
        var r = await cambio.CambiarAsync("Otra", "srv", "ana", CancellationToken.None);

        Assert.Equal(400, r.Estado);
        Assert.Equal("not_registered", JsonSerializer.SerializeToElement(r.Cuerpo).GetProperty("code").GetString());
    }

    [Fact]
    public void La_portada_sabe_que_no_hay_base_maestra_sin_cadena_de_conexion()
    {
        using var scope = Programa.CreateScope();
        // The host is built without a connection string, so the start page must report that no
        // master database exists.
        Assert.False(scope.ServiceProvider.GetRequiredService<InicioServicio>().HayMaestra);
    }

    [Fact]
    public async Task El_numero_de_soporte_con_separadores_se_rechaza_antes_de_guardar()
    {
        using var scope = Programa.CreateScope();
        var configuracion = scope.ServiceProvider.GetRequiredService<ConfiguracionServicio>();

        // The number contains spaces; the result still carries it with the separators stripped
        // ("523312345678").
        var r = await configuracion.GuardarNumeroWhatsAppAsync("52 33 1234 5678", "ana");

        Assert.False(r.Ok);
        Assert.Equal("523312345678", r.Numero);
        // ErrorInterno false shows that the refusal came from validation, not from a failed save.
        Assert.False(r.ErrorInterno);
    }

    [Fact]
    public async Task El_pool_de_puentes_rechaza_un_nombre_de_base_invalido_antes_de_leer_el_pool()
    {
        using var scope = Programa.CreateScope();
        var pool = scope.ServiceProvider.GetRequiredService<BridgePoolAdminServicio>();

        // The ';' in "ventas;drop" makes the name invalid, and the result's "error" text shows
        // which check refused it.
        var r = JsonSerializer.SerializeToElement(await pool.ReprovisionarAsync(
            new EnlaceComercialPro.Modulos.Plataforma.Modelos.ReprovisionRequest { DbName = "ventas;drop" }));

        Assert.False(r.GetProperty("ok").GetBoolean());
        Assert.Equal("Nombre de base inválido", r.GetProperty("error").GetString());
    }

    [Fact]
    public void Los_respaldos_no_se_guardan_en_la_carpeta_del_programa()
    {
        using var scope = Programa.CreateScope();
        var respaldos = scope.ServiceProvider.GetRequiredService<RespaldosServicio>();

        // A folder under the program's own base directory must be refused with the
        // reserved-destination message.
        Assert.StartsWith("Ese destino está reservado", respaldos.ValidarRuta(Path.Combine(AppContext.BaseDirectory, "respaldos")));
    }

    [Theory]
    [InlineData("192.168.1.20", true)]
    [InlineData("10.0.0.5", true)]
    [InlineData("8.8.8.8", false)]
    public void Un_recurso_de_red_para_respaldos_solo_vale_en_la_red_local(string ip, bool local) =>
        Assert.Equal(local, ReglasRespaldos.EsDireccionLocal(System.Net.IPAddress.Parse(ip)));

    [Fact]
    public async Task Las_empresas_disponibles_para_el_pool_salen_del_descubrimiento()
    {
        using var scope = Programa.CreateScope();
        var pool = scope.ServiceProvider.GetRequiredService<BridgePoolAdminServicio>();

        // The pool's list of available companies is built from whatever discovery it is given,
        // here the one-company fake.
        var r = JsonSerializer.SerializeToElement(await pool.DisponiblesAsync(new Descubrimiento()));

        Assert.True(r.GetProperty("ok").GetBoolean());
        // Exactly one entry comes back, and its dbName matches the fake's "Ventas".
        var e = Assert.Single(r.GetProperty("empresas").EnumerateArray());
        Assert.Equal("Ventas", e.GetProperty("dbName").GetString());
    }

    [Fact]
    public void El_pool_de_puentes_acepta_puntos_en_el_nombre_de_base_pero_no_solo_puntos()
    {
        // Dots are allowed inside a name such as "ventas.2024", but a name made only of dots is
        // refused.
        Assert.True(ReglasBridgePoolAdmin.EsIdentValido("ventas.2024"));
        Assert.False(ReglasBridgePoolAdmin.EsIdentValido(".."));
    }

    [Fact]
    public void Un_catalogo_guardado_en_base64_con_marca_UTF8_se_lee()
    {
        var xml = "<catalogo><item/></catalogo>";
        // The UTF-8 byte-order mark goes in front of the XML bytes; AXml must drop it and return
        // the exact original text.
        var datos = System.Text.Encoding.UTF8.GetPreamble().Concat(System.Text.Encoding.UTF8.GetBytes(xml)).ToArray();

        Assert.Equal(xml, AddContenido.AXml(Convert.ToBase64String(datos)));
    }
}
