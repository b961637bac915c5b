/*
 * Tests for the accounting reports controller, built with a null first dependency, a null logger
 * and a fake company service that counts how often the current company is resolved. Because that
 * first dependency is null, any path that reached it would throw, so passing tests show that bad
 * input is answered before data access. A malformed database name is reported in a 200 body after
 * exactly one company lookup, and out-of-range periods get 400 before any lookup. Two further
 * checks call a private classifier by reflection and the static connection-string builder.
 */
using EnlaceComercialPro.Modulos.Contabilidad.Controllers;
using EnlaceComercialPro.Services.Contabilidad;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;
using EnlaceComercialPro.Tests.Marketing;

namespace EnlaceComercialPro.Tests.Contabilidad;

public class ReportesContablesTests
{
    /// <summary>
    /// Fake company service. The catalogue is empty, and each ActualAsync call increments Consultas
    /// and returns a company whose database name is the constructor argument.
    /// </summary>
    private sealed class EmpresaFija(string db) : IContabilidadEmpresaService
    {
        public int Consultas;
        public string InstanceConn => "";
        public Task<IReadOnlyList<EmpresaContable>> CatalogoAsync() => Task.FromResult<IReadOnlyList<EmpresaContable>>([]);
        public Task<IReadOnlyList<EmpresaContable>> DisponiblesAsync() => CatalogoAsync();
        public Task<EmpresaContable> ActualAsync() { Consultas++; return Task.FromResult(new EmpresaContable(db, null, "AAA010101AAA", true)); }
    }

    private static ContabilidadReportesController Controlador(IContabilidadEmpresaService empresa)
        => new(null!, NullLogger<ContabilidadReportesController>.Instance, empresa);

    [Fact]
    public async Task LibroMayorDetalle_SinBaseContableValida_LoDiceSinConsultarLaBase()
    {
        // The name contains a semicolon, so it cannot be a valid database name. The report must
        // answer with an error instead of querying that base.
        var empresa = new EmpresaFija("CT;DROP");

        var r = Assert.IsType<OkObjectResult>(await Controlador(empresa).LibroMayorDetalle(2025, 1, 12, "1101"));

        // Exactly one lookup shows that the company was resolved and the work stopped right after.
        Assert.Equal(1, empresa.Consultas);
        // The value is read through its ToString text, so the ok flag and the message are matched
        // as they appear in that rendering.
        Assert.Contains("ok = False", r.Value!.ToString());
        Assert.Contains("Empresa contable no resuelta", r.Value!.ToString());
    }

    [Fact]
    public async Task Reportes_AnioFueraDeRango_SeRechazanAntesDeBuscarLaEmpresa()
    {
        var empresa = new EmpresaFija("CT_EMPRESA");
        var c = Controlador(empresa);

        // Each call has one period value out of range. Consultas staying at zero proves that
        // validation runs before the company is resolved.
        Assert.IsType<BadRequestObjectResult>(await c.LibroMayor(5, 2023));
        Assert.IsType<BadRequestObjectResult>(await c.Diot(2025, 13));
        Assert.IsType<BadRequestObjectResult>(await c.DashboardCfo(5, 1999));
        Assert.Equal(0, empresa.Consultas);
    }

    [Fact]
    public void EsDeudora_TiposEyF_SonDeudoras()
    {
        // EsDeudora is private, so it is reached through the reflection helper. The lowercase "f"
        // passing shows that the type letter is compared without regard to case.
        Assert.True(Privados.Llamar<bool>(typeof(ContabilidadReportesController), "EsDeudora", "E"));
        Assert.True(Privados.Llamar<bool>(typeof(ContabilidadReportesController), "EsDeudora", "f"));
        Assert.False(Privados.Llamar<bool>(typeof(ContabilidadReportesController), "EsDeudora", "B"));
    }

    [Fact]
    public void ConexionInstancia_ConservaElCertificadoQueDiceLaCadenaDeLaEmpresa()
    {
        // The builder must keep TrustServerCertificate=False from the company's string rather than
        // turning it on.
        var cs = EnlaceComercialPro.Modulos.Contabilidad.Datos.ReportesContablesDatos.ConexionInstancia(
            "Server=srv;Database=CT_EMPRESA;User Id=u;Password=p;TrustServerCertificate=False");

        Assert.False(new Microsoft.Data.SqlClient.SqlConnectionStringBuilder(cs).TrustServerCertificate);
    }
}
