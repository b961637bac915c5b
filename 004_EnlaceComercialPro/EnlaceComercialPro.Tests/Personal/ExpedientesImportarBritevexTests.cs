using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Personal;

public class ExpedientesImportarBritevexTests
{
    private sealed class SinEmpresa : IPersonalConnectionAccessor
    {
        public string Empresa => "";
        public string Slug => "";
        public string GetConexionIBC() => throw new InvalidOperationException("sin empresa activa");
    }

    [Fact]
    public async Task Sin_empresa_activa_el_resumen_responde_503()
    {
        var c = new ExpedientesImportarBritevexController(new SinEmpresa(), NullLogger<ExpedientesImportarBritevexController>.Instance);

        var r = Assert.IsType<ObjectResult>(await c.Resumen());
        Assert.Equal(503, r.StatusCode);
    }
}
