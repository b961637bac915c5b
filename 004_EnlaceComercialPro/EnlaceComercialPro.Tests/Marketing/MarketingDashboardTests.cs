/*
 * Checks that the marketing funnel clamps an out-of-range day window to 90 and, with no connection
 * string configured, returns an empty funnel instead of failing.
 */
using EnlaceComercialPro.Modulos.Marketing.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Tests.Marketing;

public class MarketingDashboardTests
{
    [Theory]
    [InlineData(0)]
    [InlineData(4000)]
    public async Task Embudo_VentanaFueraDeRangoEs90_YSinBaseDevuelveEmbudoVacio(int dias)
    {
        var svc = new MarketingDashboardService(new ConexionMaestra(new ConfigurationBuilder().Build()));
        var e = await svc.EmbudoAsync(dias);
        Assert.Equal(90, e.Dias);
        Assert.Equal(0, e.TotalLeads);
        Assert.Equal(0, e.TasaConversion);
        Assert.Empty(e.PorCanal);
    }
}
