/*
 * Checks two helpers of OrdenCompraPdfService that are used when filling the purchase-order
 * template.
 */
using EnlaceComercialPro.Modulos.Compras.Servicios;

namespace EnlaceComercialPro.Tests.Compras;

public class OrdenCompraPdfTests
{
    [Fact]
    public void LoQueSeLlenaEnLaPlantillaNoPuedeAbrirOtraMarca()
    {
        // Outer spaces are trimmed and the doubled braces are split apart, so the value cannot
        // form a template marker; null becomes empty.
        Assert.Equal("{ {folio} }", OrdenCompraPdfService.Esc("  {{folio}} "));
        Assert.Equal("", OrdenCompraPdfService.Esc(null));
    }

    [Fact]
    public void UnCampoAusenteONuloDeLaCabeceraSeLlenaVacio()
    {
        // The header holds a filled key, a key mapped to null and no Moneda key, so the three
        // asserts cover present, null and absent entries.
        var cab = new Dictionary<string, object> { ["Folio"] = "OC-7", ["Notas"] = null! };
        Assert.Equal("OC-7", OrdenCompraPdfService.V(cab, "Folio"));
        Assert.Equal("", OrdenCompraPdfService.V(cab, "Notas"));
        Assert.Equal("", OrdenCompraPdfService.V(cab, "Moneda"));
    }
}
