/*
 * Checks which FIT option values count as switched on.
 */
using EnlaceComercialPro.Modulos.Nomina.Datos;

namespace EnlaceComercialPro.Tests.Nomina;

public class ImportFitImportarTests
{
    [Fact]
    public void OpcionActiva_SoloConSUnoOTrue()
    {
        // " s " counts after trimming, "0" does not, "true" does, and a missing key is off.
        var cfg = new Dictionary<string, string> { ["FitOpcion1"] = " s ", ["FitOpcion2"] = "0", ["FitOpcion3"] = "true" };
        Assert.True(ImportFitDatos.OpcionActiva(cfg, "FitOpcion1"));
        Assert.False(ImportFitDatos.OpcionActiva(cfg, "FitOpcion2"));
        Assert.True(ImportFitDatos.OpcionActiva(cfg, "FitOpcion3"));
        Assert.False(ImportFitDatos.OpcionActiva(cfg, "FitConcepto8"));
    }
}
