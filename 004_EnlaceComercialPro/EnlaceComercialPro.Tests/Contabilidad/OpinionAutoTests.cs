/*
 * Checks that AddContabilidadModule registers exactly two hosted services, the SAT opinion service
 * followed by the IMSS one, and that ReporteServicio.HoraMexico runs six hours behind UTC.
 */
using EnlaceComercialPro.Modulos.Contabilidad.Servicios;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using SynoBex.Modulos.Contabilidad;

namespace EnlaceComercialPro.Tests.Contabilidad;

public class OpinionAutoTests
{
    [Fact]
    public void AddContabilidadModule_RegistraLasOpinionesSatEImssEnSegundoPlano()
    {
        var hospedados = new ServiceCollection().AddContabilidadModule()
            .Where(d => d.ServiceType == typeof(IHostedService)).Select(d => d.ImplementationType).ToList();

        Assert.Equal(new[] { typeof(OpinionSatAutoService), typeof(OpinionImssAutoService) }, hospedados);
    }

    [Fact]
    public void HoraMexico_EsLaHoraDelCentroSinHorarioDeVerano()
    {
        var desfase = ReporteServicio.HoraMexico() - DateTime.UtcNow;

        // The 0.01-hour band absorbs the time between the two clock reads. A fixed six-hour offset
        // means the check holds in every season.
        Assert.InRange(desfase.TotalHours, -6.01, -5.99);
    }
}
