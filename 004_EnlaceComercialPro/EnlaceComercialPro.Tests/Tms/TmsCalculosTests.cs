/*
 * Checks TMS arithmetic: trip cost projections, operator pay against the amount collected, driver
 * app totals, and the projected-versus-real trip summary. Viaje builds a trip with vehicle 12 and
 * 1000 in projected tolls. Servicio builds a TmsService whose accessor returns an empty connection
 * string, so CalcularResumen must work from its arguments alone.
 */
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Tms;

public class TmsCalculosTests
{
    private static TmsViaje Viaje(decimal km, bool idaYVuelta = false) => new()
    {
        DistanciaKm = km, IdaYVuelta = idaYVuelta, VehiculoCodigo = 12, ProyPeajes = 1000m,
    };

    [Fact]
    public void Proyeccion_de_viaje_con_operador_por_dia()
    {
        // Uses a default TmsConfig, so Dias, Viaticos, CostoFijo and Operador follow from its
        // default values.
        var p = CotizadorFletesService.CalcularProyeccionViaje(Viaje(700m), new TmsConfig(), 0.15m);

        // 700 km / 2.30 km/L × 20.46 $/L sin IVA (÷1.16); 2 días de 350 km.
        Assert.Equal(5368.07m, p.Combustible);
        Assert.Equal(2m, p.Dias);
        Assert.Equal(600m, p.Viaticos);
        Assert.Equal(2100m, p.CostoFijo);
        Assert.Equal(960m, p.Operador);
        Assert.Equal(700m, p.KmTotales);
    }

    [Fact]
    public void Proyeccion_al_guardar_usa_el_combustible_de_la_cotizacion_para_el_pct_del_operador()
    {
        var cfg = new TmsConfig { OperadorPorcentaje = true, PctOperador = 0.2m };

        // A round trip doubles 350 km to 700, so the reported fuel equals the 700 km case; the
        // forced 4000 feeds only the operator percentage.
        var p = TmsReglas.Proyeccion(Viaje(350m, idaYVuelta: true), cfg, 0.15m, forzarCombustible: 4000m);

        // base 1000 + 4000 + 600 + 2100 = 7700; 7700 × 1.15 / (1 − 0.2 × 1.15) = 11500; × 0.2.
        Assert.Equal(2300m, p.Operador);
        Assert.Equal(5368.07m, p.Combustible);
        Assert.Equal(700m, p.KmTotales);
    }

    [Fact]
    public void Proyeccion_sin_viaje_o_sin_config_queda_vacia()
    {
        // A null trip or config returns a zeroed projection instead of throwing.
        Assert.Equal(0m, CotizadorFletesService.CalcularProyeccionViaje(null!, new TmsConfig(), 0m).Operador);
        Assert.Equal(0m, CotizadorFletesService.CalcularProyeccionViaje(Viaje(100m), null!, 0m).KmTotales);
    }

    [Fact]
    public void Pago_del_operador_por_porcentaje_de_lo_cobrado()
    {
        var cfg = new TmsConfig { OperadorPorcentaje = true, PctOperador = 0.5m };

        // 100.25 × 0.5 = 50.125, which is expected as 50.13, so the half cent rounds up rather
        // than to even.
        var (monto, basePago) = TmsLiquidacionService.PagoOperadorViaje(cfg, 900m, 100.25m);

        Assert.Equal(50.13m, monto);
        Assert.Equal(TmsLiquidacionService.BASE_PCT_COBRADO, basePago);
    }

    [Fact]
    public void Pago_del_operador_sin_cobro_o_fuera_de_porcentaje_paga_lo_proyectado()
    {
        var pct = new TmsConfig { OperadorPorcentaje = true, PctOperador = 0.5m };
        // With nothing collected, the projected 900 is paid on the projected-percentage base.
        Assert.Equal((900m, TmsLiquidacionService.BASE_PCT_PROYECTADO), TmsLiquidacionService.PagoOperadorViaje(pct, 900m, null));

        var fuera = new TmsConfig { OperadorPorcentaje = true, PctOperador = 1m };
        // A percentage of 1 is out of range and falls back to the per-day base, paying the
        // projected 900 even though 5000 was collected.
        Assert.Equal((900m, TmsLiquidacionService.BASE_POR_DIA), TmsLiquidacionService.PagoOperadorViaje(fuera, 900m, 5000m));
    }

    [Fact]
    public void Totales_de_la_app_del_chofer()
    {
        // Trace: the first items give 1000 + 500 = 1500, and the second items give 200 + 0 plus
        // the extra 100 = 300. Then 1500 + 300 − 150 = 1650, and the third items add up to 50.
        var t = ReglasMovilChofer.Totales(new[] { (1000m, 200m, 50m), (500m, 0m, 0m) }, new[] { 100m }, -150m);

        Assert.Equal(new TotalesLiquidacionApp(1500m, 300m, -150m, 1650m, 50m), t);
    }

    [Fact]
    public void Resumen_de_viaje_compara_proyectado_contra_real_sin_iva()
    {
        var v = new TmsViaje { ProyPeajes = 1000m, ProyCombustible = 3000m, ProySubtotal = 4000m, ProyTotal = 6000m };
        var gastos = new List<TmsGastoReal>
        {
            new() { Concepto = "Peajes", Importe = 1160m, Conciliado = true },
            new() { Concepto = "Combustible", Importe = 2320m },
        };

        // Real amounts are divided by 1.16: tolls go from 1160 to 1000 and fuel from 2320 to 2000.
        // Against the 3000 projected for fuel, the variance is −1000 and the real cost is 3000.
        var r = Servicio().CalcularResumen(v, gastos, 0.16m);

        Assert.Equal(1000m, r.Conceptos.Single(l => l.Concepto == "Peajes").Real);
        Assert.Equal(-1000m, r.Conceptos.Single(l => l.Concepto == "Combustible").Variacion);
        Assert.Equal(3000m, r.CostoReal);
        // With nothing collected, profit is estimated: 3000 fits the 6000 projected total minus
        // the 3000 cost. The conciliated 1000 out of 3000 gives 33.3%.
        Assert.Equal(3000m, r.UtilidadReal);
        Assert.True(r.UtilidadEsEstimada);
        Assert.Equal(33.3m, r.PctRespaldado);
        Assert.True(r.CostoRealTieneEstimados);
    }

    [Fact]
    public void Resumen_usa_lo_cobrado_y_corrige_una_tasa_de_iva_invalida()
    {
        var v = new TmsViaje { ProySubtotal = 0m, ProyTotal = 6000m, MontoCobrado = 5000m };
        var gastos = new List<TmsGastoReal> { new() { Concepto = "Peajes", Importe = 1160m } };

        // An IVA rate of 0.9 is replaced by 0.16. The 5000 collected minus 1000 in real tolls
        // gives a non-estimated profit of 4000.
        var r = Servicio().CalcularResumen(v, gastos, 0.9m);

        Assert.Equal(0.16m, r.TasaIvaCostos);
        Assert.Equal(4000m, r.UtilidadReal);
        Assert.False(r.UtilidadEsEstimada);
    }

    private static TmsService Servicio() => new(new SinConexion(), NullLogger<TmsService>.Instance);

    private sealed class SinConexion : IConnectionStringAccessor
    {
        public string GetConexionIBC() => "";
    }
}
