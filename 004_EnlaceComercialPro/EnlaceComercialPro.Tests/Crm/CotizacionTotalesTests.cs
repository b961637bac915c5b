/*
 * Checks CalcularPartida, the per-line arithmetic of a quote.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>The line arithmetic of a quote (also used when a new version re-prices a quote).</summary>
public class CotizacionTotalesTests
{
    [Fact]
    public void Partida_RedondeaPrecio_AplicaDescuentoYLuegoIva()
    {
        // The price 100.005 rounds up to 100.01. Then 3 × 100.01 = 300.03, 10% off is 30.003 →
        // 30.00, the subtotal is 300.03 − 30.00 = 270.03, and 16% IVA of that is 43.2048 → 43.20.
        var r = CotizacionesRepository.CalcularPartida(3m, 100.005m, 10m, 16m);

        Assert.Equal(100.01m, r.precioUnitario);
        Assert.Equal(0.10m, r.descuentoPorcentaje);
        Assert.Equal(30.00m, r.descuentoMonto);
        Assert.Equal(270.03m, r.subtotal);
        Assert.Equal(43.20m, r.ivaMonto);
    }

    [Fact]
    public void Partida_PorcentajesComoFraccionOFueraDeRango()
    {
        Assert.Equal(CotizacionesRepository.CalcularPartida(2m, 50m, 10m, 16m), CotizacionesRepository.CalcularPartida(2m, 50m, 0.10m, 0.16m));

        // A 250% discount is capped at the full 80, leaving a zero subtotal and so zero IVA.
        var r = CotizacionesRepository.CalcularPartida(1m, 80m, 250m, -5m);
        Assert.Equal(80m, r.descuentoMonto);
        Assert.Equal(0m, r.subtotal);
        Assert.Equal(0m, r.ivaMonto);
    }
}
