/*
 * Checks that confirming a FIT import is rejected with 400 when the payroll belongs to another
 * company or the period id is 0.
 */
using EnlaceComercialPro.Modulos.Nomina.Controllers;

namespace EnlaceComercialPro.Tests.Nomina;

public class ImportFitConfirmarTests
{
    /// <summary>
    /// The connection string points at port 1 with a one-second timeout, so any database call these
    /// tests reached would fail quickly.
    /// </summary>
    private sealed class Empresa(bool? corresponde) : EnlaceComercialPro.Modulos.Plataforma.Servicios.INominaCompanyContext
    {
        public bool Resolved => true;
        public string Db => "NOM_PRUEBA";
        public string ConnectionString => "Server=127.0.0.1,1;Database=NOM_PRUEBA;Connect Timeout=1";
        public string RfcEmpresa => "";
        public string RfcNomina => "";
        public bool? CorrespondeAEmpresa => corresponde;
        public string? DbDeLaEmpresa => null;
    }

    private static int? Estado(Microsoft.AspNetCore.Mvc.IActionResult r) => (r as Microsoft.AspNetCore.Mvc.ObjectResult)?.StatusCode;

    [Fact]
    public async Task Confirmar_RechazaLaNominaDeOtraEmpresaYElPeriodoSinId()
    {
        // Mismatched company with id 7, then a matching company with id 0: both give 400.
        Assert.Equal(400, Estado(await ImportFitPrueba.Crear(new Empresa(false)).Confirmar(7)));
        Assert.Equal(400, Estado(await ImportFitPrueba.Crear(new Empresa(true)).Confirmar(0)));
    }
}
