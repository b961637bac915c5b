using EnlaceComercialPro.Models;
using EnlaceComercialPro.Tests.Plataforma;
using Xunit;

namespace EnlaceComercialPro.Tests.Core;

public class WrappersPendientesTests
{
    [Fact]
    public void CupoTrabajadores_sin_licencia_valida_no_da_lugares()
    {
        Assert.Equal(0, Intermediarios.CupoTrabajadores(LicenciaFalsa.Invalida(), 0));
        Assert.Equal(5, Intermediarios.CupoTrabajadores(new LicenciaFalsa(new LicenseInfo { IsValid = true, MaxWorkers = 5 }, 0), 0));
    }

    [Fact]
    public void CaracterDispmag_toma_la_inicial_normalizada_o_X()
    {
        Assert.Equal('A', Intermediarios.CaracterDispmag("  ángel", 0));
        Assert.Equal('X', Intermediarios.CaracterDispmag("", 0));
    }
}
