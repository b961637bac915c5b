/*
 * Tests the order in which CotizadorCookieStore picks the marketplace session cookie. A cookie set
 * in memory comes first, then configuration Britevex:Marketplace:SessionCookie, then environment
 * variable BRITEVEX_MARKETPLACE_SESSION. A blank value at any level falls through to the next. The
 * environment variable is shared by the whole process, so every test that sets it clears it in
 * finally.
 */
using EnlaceComercialPro.Modulos.Integraciones.Servicios;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Tests.Integraciones;

public class CotizadorCookieStoreTests
{
    private const string Variable = "BRITEVEX_MARKETPLACE_SESSION";

    private static CotizadorCookieStore Almacen(string? cookieConfig) => new(new ConfigurationBuilder()
        .AddInMemoryCollection(new Dictionary<string, string?> { ["Britevex:Marketplace:SessionCookie"] = cookieConfig })
        .Build());

    [Fact]
    public void CookieManual_GanaAConfiguracion_QueGanaAlEntorno()
    {
        Environment.SetEnvironmentVariable(Variable, "sesion=entorno");
        try
        {
            var almacen = Almacen("sesion=config");
            Assert.Equal("sesion=config", almacen.GetCookie());

            // SetCookie also stores its second argument as Origen and stamps
            // UltimaActualizacionUtc.
            almacen.SetCookie("sesion=manual", "paste-manual");

            Assert.Equal("sesion=manual", almacen.GetCookie());
            Assert.True(almacen.TieneCookieEnMemoria);
            Assert.Equal("paste-manual", almacen.Origen);
            Assert.NotNull(almacen.UltimaActualizacionUtc);
        }
        finally { Environment.SetEnvironmentVariable(Variable, null); }
    }

    [Fact]
    public void SinManualNiConfiguracion_TomaElEntorno_YUnEntornoEnBlancoNoCuenta()
    {
        var almacen = Almacen(null);
        try
        {
            // The variable is set after the store is built and still seen, so GetCookie reads the
            // environment on each call.
            Environment.SetEnvironmentVariable(Variable, "sesion=entorno");
            Assert.Equal("sesion=entorno", almacen.GetCookie());

            Environment.SetEnvironmentVariable(Variable, "   ");
            Assert.Null(almacen.GetCookie());
        }
        finally { Environment.SetEnvironmentVariable(Variable, null); }
    }

    [Fact]
    public void CookieManualEnBlanco_VuelveALaConfiguracion()
    {
        var almacen = Almacen("sesion=config");
        almacen.SetCookie("sesion=manual");

        // A blank cookie clears the in-memory value, so configuration wins again. Origen still
        // updates.
        almacen.SetCookie("  ", "cotizador");

        Assert.Equal("sesion=config", almacen.GetCookie());
        Assert.False(almacen.TieneCookieEnMemoria);
        Assert.Equal("cotizador", almacen.Origen);
    }
}
