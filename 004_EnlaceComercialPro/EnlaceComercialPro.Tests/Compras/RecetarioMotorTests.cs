/*
 * RecetarioMotor keeps three per-insumo dictionaries (Insumos, Equiv and Precios) that must be
 * filled before Linea or EnUnidadPrecio are called, and both look up by insumo ID. Motor seeds
 * insumo 1, priced per KG with a GR equivalence and a list price worked out as 500 / 25 = 20 per
 * KG.
 */
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;
using SynoBex.Modulos.Compras.Servicios.Recetario;

namespace EnlaceComercialPro.Tests.Compras;

public class RecetarioMotorTests
{
    private static RecetarioMotor Motor()
    {
        var m = new RecetarioMotor();
        m.Insumos[1] = new RecetarioMotor.InsumoRow { InsumoID = 1, Nombre = "Arroz", UnidadPrecio = "KG" };
        // The case-insensitive comparer is what lets the lowercase "gr" passed to Linea find the
        // GR factor.
        m.Equiv[1] = new(StringComparer.OrdinalIgnoreCase) { ["GR"] = (0.001m, false) };
        m.Precios[1] = RecetarioCalculo.ResolverPrecio(25m, 500m, "Granos SA", null, null, null, null, false);
        return m;
    }

    [Fact]
    public void ElMotor_CosteaUnaCantidadDeInsumoConSusEquivalenciasYPrecios()
    {
        // Trace: 250 × 0.001 = 0.25 KG, and 0.25 × 20 = 5.
        var l = Motor().Linea(1, 250m, "gr");
        Assert.Equal(5m, l.Importe);
        Assert.Equal(0.25m, Motor().EnUnidadPrecio(1, 250m, "GR"));
    }

    [Fact]
    public void UnInsumoDesconocidoOSinConversion_NoRompeElCosteo()
    {
        var m = Motor();
        // An unknown ID gives a line flagged SinPrecio instead of throwing. EnUnidadPrecio returns
        // null both for a unit with no conversion and for an unknown insumo.
        Assert.True(m.Linea(99, 1m, "KG").SinPrecio);
        Assert.Null(m.EnUnidadPrecio(1, 3m, "PZA"));
        Assert.Null(m.EnUnidadPrecio(99, 3m, "KG"));
    }
}
