/*
 * Pins the recipe costing arithmetic in RecetarioCalculo. ResolverPrecio picks a price and its
 * source. CostoLinea converts the used quantity into the price's unit with an equivalence map of
 * factor and estimated flag, then multiplies. Totalizar sums the lines, divides by the yield and
 * counts lines left without an amount. Purchase rounding and portion scaling are pinned
 * separately.
 */
using SynoBex.Modulos.Compras.Servicios.Recetario;
using Equivalencias = System.Collections.Generic.Dictionary<string, (decimal Valor, bool Estimado)>;

namespace EnlaceComercialPro.Tests.Compras;

public class RecetarioCalculoTests
{
    [Fact]
    public void UnaReceta_SeCosteaConElPrecioDeListaEnLaUnidadDelPrecio_YSeRepartePorPorcion()
    {
        // Arroz: bulto de 25 kg a 500 → 20 por KG; se usan 500 GR (0.001 KG por GR).
        var arroz = RecetarioCalculo.ResolverPrecio(25m, 500m, "Granos SA", null, null, null, null, false);
        var gr = new Equivalencias { ["GR"] = (0.001m, false) };
        // Trace: 500 × 0.001 = 0.5 KG, and 0.5 × 20 = 10. This needs the unit text "gramos" to be
        // matched to the GR equivalence.
        var l1 = RecetarioCalculo.CostoLinea(500m, "gramos", "KG", gr, arroz);
        // Aceite: 2 L a precio de compra 90 por caja de 1 → 90 por L.
        var aceite = RecetarioCalculo.ResolverPrecio(1m, null, null, 90m, "Aceites", null, null, false);
        // Trace: 2 × 90 = 180 with no equivalence map, so "lts" has to be read as the price unit L
        // itself.
        var l2 = RecetarioCalculo.CostoLinea(2m, "lts", "L", null, aceite);

        // Total 10 + 180 = 190; with a yield of 10 portions, 190 / 10 = 19 per portion.
        var costo = RecetarioCalculo.Totalizar(new[] { l1, l2 }, rendimiento: 10);

        Assert.Equal("lista", arroz.Fuente);
        Assert.Equal(10m, l1.Importe);
        Assert.Equal(180m, l2.Importe);
        Assert.Equal(190m, costo.Total);
        Assert.Equal(19m, costo.PorPorcion);
        Assert.Equal(0, costo.Faltantes);
    }

    [Fact]
    public void SinConversionNiPrecio_LaLineaQuedaSinImporte_YCuentaComoFaltante()
    {
        // The first line has a price of 5 but cannot convert PZA to KG without equivalences. The
        // second converts KG to KG but has a default price record.
        var precio = new RecetarioCalculo.PrecioInsumo { Precio = 5m };
        var sinConv = RecetarioCalculo.CostoLinea(3m, "PZA", "KG", null, precio);
        var sinPrecio = RecetarioCalculo.CostoLinea(3m, "KG", "KG", null, new RecetarioCalculo.PrecioInsumo());

        // A yield of 0 leaves PorPorcion null instead of dividing by zero. The two flagged lines
        // count as 2 missing.
        var costo = RecetarioCalculo.Totalizar(new[] { sinConv, sinPrecio }, 0);

        Assert.True(sinConv.SinConversion);
        Assert.True(sinPrecio.SinPrecio);
        Assert.Equal(2, costo.Faltantes);
        Assert.Null(costo.PorPorcion);
    }

    [Fact]
    public void LitrosYKilos_SeTomanUnoAUno_ComoEstimado()
    {
        // With no equivalences, L and KG are taken as 1 to 1 and the result is marked as
        // estimated.
        Assert.Equal(1m, RecetarioCalculo.Factor("L", "KG", null, out var estimado));
        Assert.True(estimado);
    }

    [Fact]
    public void SinFactorDePresentacion_NoSeUsaLaLista_YSeCaeALaCotizacionMarcada()
    {
        // Without the first (presentation) argument, the list price of 500 is ignored and the
        // quote of 22 is used. The final true flags it, so both FaltaPresentacion and Revisar are
        // set.
        var p = RecetarioCalculo.ResolverPrecio(null, 500m, "Lista", null, null, 22m, "Cot", true);

        Assert.Equal("cotización", p.Fuente);
        Assert.Equal(22m, p.Precio);
        Assert.True(p.FaltaPresentacion);
        Assert.True(p.Revisar);
    }

    [Fact]
    public void LaCompra_SeRedondeaAPresentacionesCompletas_DescontandoLaExistencia()
    {
        // 51 / 25 = 2.04, which rounds up to 3 whole packages. 1.2341 with a package of 1 gives
        // 1.235, so the quantity is rounded up at the third decimal.
        Assert.Equal(3m, RecetarioCalculo.CantidadCompra(51m, 25m));
        Assert.Equal(1.235m, RecetarioCalculo.CantidadCompra(1.2341m, 1m));
        // 51 needs 3 packages, less 2 in stock, so 1. 10 needs 1 package, less 1 in stock, so 0
        // and not a negative.
        Assert.Equal(1m, RecetarioCalculo.CantidadCompraNeta(51m, 25m, existenciaUnidadesCompra: 2m));
        Assert.Equal(0m, RecetarioCalculo.CantidadCompraNeta(10m, 25m, existenciaUnidadesCompra: 1m));
    }

    [Fact]
    public void Escalar_PasaLaCantidadDeLaRecetaALasPorcionesPedidas()
    {
        // 10 × 300 / 100 = 30. A base of 0 portions returns 0 instead of dividing by zero.
        Assert.Equal(30m, RecetarioCalculo.Escalar(10m, 300, 100));
        Assert.Equal(0m, RecetarioCalculo.Escalar(10m, 300, 0));
    }
}
