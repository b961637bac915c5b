/*
 * Checks that the FIT period import returns a BadRequest with an error key when the period is 0 or
 * the uploaded file gives no readable row.
 */
using System.Text;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Tests.Nomina;

/// <summary>The FIT period import of the SynoBex piece (Index): what it refuses before opening the payroll database.</summary>
public class ImportFitPeriodoTests
{
    /// <summary>
    /// The connection string points at port 1 with a one-second timeout.
    /// </summary>
    private sealed class Empresa : EnlaceComercialPro.Modulos.Plataforma.Servicios.INominaCompanyContext
    {
        public bool Resolved => true;
        public string Db => "NOM_PRUEBA";
        public string ConnectionString => "Server=127.0.0.1,1;Database=NOM_PRUEBA;Connect Timeout=1";
        public string RfcEmpresa => "";
        public string RfcNomina => "";
        public bool? CorrespondeAEmpresa => true;
        public string? DbDeLaEmpresa => null;
    }

    /// <summary>
    /// The BadRequest value is an object whose "error" property is read by reflection.
    /// </summary>
    private static string Error(IActionResult r)
    {
        var v = Assert.IsType<BadRequestObjectResult>(r).Value!;
        return (string)v.GetType().GetProperty("error")!.GetValue(v)!;
    }

    [Fact]
    public async Task Index_PideElPeriodoYAlgunaFilaLeible()
    {
        var c = ImportFitPrueba.Crear(new Empresa());
        Assert.Equal("nomina.importar-fit.sin-periodo", Error(await c.Index(0, null, null)));
        // Neither line yields a readable row, so the import stops with sin-filas.
        var bytes = Encoding.UTF8.GetBytes("linea corta\nOTRA\n");
        var pd = new FormFile(new MemoryStream(bytes), 0, bytes.Length, "pd", "pd.txt");
        Assert.Equal("nomina.importar-fit.sin-filas", Error(await c.Index(7, pd, null)));
    }
}
