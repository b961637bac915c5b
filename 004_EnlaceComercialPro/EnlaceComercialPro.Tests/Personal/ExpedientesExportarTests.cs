/*
 * Checks that an unknown status filter gets a 400 before the database is opened; the accessor
 * throws if asked for a connection, so reaching it would fail the test.
 */
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Personal;

public class ExpedientesExportarTests
{
    private sealed class SinBase : IPersonalConnectionAccessor
    {
        public string Empresa => "EMP01";
        public string Slug => "emp01";
        public string GetConexionIBC() => throw new InvalidOperationException("no debe abrir la base");
    }

    [Fact]
    public async Task Un_estatus_desconocido_se_rechaza_antes_de_abrir_la_base()
    {
        var c = new ExpedientesExportarBritevexController(new SinBase(), NullLogger<ExpedientesExportarBritevexController>.Instance);

        Assert.IsType<BadRequestObjectResult>(await c.Exportar("vigente"));
    }
}
