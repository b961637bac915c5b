using QuareNo.Motor.Fiscal;
using Xunit;

namespace QuareNoMotor.Tests;

public class IsrTests
{
    private static readonly IsrCalculator Isr = new(TablaIsr.Mensual2026());

    [Fact]
    public void IsrYSubsidio_Quincena()
    {
        // 1500 / 15 × 30.4 = 3040 → 14.32 + (3040 − 746.05) × 6.40 % = 161.1328; × 15 / 30.4 = 79.51.
        Assert.Equal(new ResultadoIsr(79.51m, 0m, 79.51m), Isr.CalcularPeriodo(1500m, 15m, finMes: false));
        // Fin de mes: subsidio 535.65 / 30 × 15 = 267.83, aplicado hasta el ISR (79.51); D49 = 0.
        Assert.Equal(new ResultadoIsr(79.51m, 79.51m, 0m), Isr.CalcularPeriodo(1500m, 15m, finMes: true));
    }

    [Fact]
    public void Tabla_RenglonesYBordes()
    {
        var t = TablaIsr.Mensual2026();
        // 746.04 queda en el primer renglón: (746.04 − 0.01) × 1.92 %.
        Assert.Equal(14.323776m, t.Calcular(746.04m));
        Assert.Equal(0.0192m, t.TasaMarginal(746.04m));
        // El límite inferior pertenece a su renglón: sólo la cuota fija.
        Assert.Equal(14.32m, t.Calcular(746.05m));
        Assert.Equal(0.064m, t.TasaMarginal(746.05m));
        Assert.Equal(132190.64m, t.Calcular(403910.42m));
        Assert.Equal(0.35m, t.TasaMarginal(1_000_000m));
        // Debajo del primer límite se toma el primer renglón con excedente negativo.
        Assert.Equal(-0.000192m, t.Calcular(0m));
        // Los renglones se ordenan al construir.
        var desordenada = new TablaIsr(new[] { new RenglonIsr(746.05m, 14.32m, 6.40m), new RenglonIsr(0.01m, 0m, 1.92m) });
        Assert.Equal(14.323776m, desordenada.Calcular(746.04m));
        Assert.Throws<ArgumentOutOfRangeException>(() => new TablaIsr(Array.Empty<RenglonIsr>()).Calcular(1m));
    }

    [Fact]
    public void Subsidio_SoloAFinDeMes_YNuncaMayorQueElIsr()
    {
        // Sin ingreso no hay ISR ni subsidio aplicado.
        Assert.Equal(new ResultadoIsr(0m, 0m, 0m), Isr.CalcularPeriodo(0m, 15m, finMes: true));
        Assert.Equal(0m, Isr.CalcularD41(1500m, 0m));
        // 5000 / 15 × 30.4 = 10133.33 → 371.84 + 3801.27 × 10.88 % = 785.42; × 15 / 30.4 = 387.54; menos 267.83.
        var r = Isr.CalcularPeriodo(5000m, 15m, finMes: true);
        Assert.Equal(387.54m, r.Isr);
        Assert.Equal(267.83m, r.Subsidio);
        Assert.Equal(119.71m, r.IsrNeto);
        // Un subsidio mensual propio cambia el prorrateo: 300 / 30 × 15 = 150.
        Assert.Equal(150m, new IsrCalculator(TablaIsr.Mensual2026(), 300m).CalcularPeriodo(5000m, 15m, true).Subsidio);
    }

    [Fact]
    public void Subsidio_SoloHastaElTope_YSeRestaDelIsr()
    {
        // 40000 / 30 × 30.4 = 40533.33 → 6767.22; × 30 / 30.4 = 6678.18. Sobre el tope de 11492.67: sin subsidio.
        Assert.Equal(new ResultadoIsr(6678.18m, 0m, 6678.18m), Isr.CalcularPeriodo(40000m, 30m, finMes: true));
        // Semana de 10000: 10000 / 7 × 30.4 = 43428.57 → 5447.02 + 8508.35 × 23.52 % = 7448.18; × 7 / 30.4 = 1715.04.
        Assert.Equal(new ResultadoIsr(1715.04m, 0m, 1715.04m), Isr.CalcularPeriodo(10000m, 7m, finMes: true));
        // 6000 → 6080 → 14.32 + 5333.95 × 6.40 % = 355.69; × 30 / 30.4 = 351.01, menos 351.01 de subsidio.
        Assert.Equal(new ResultadoIsr(351.01m, 351.01m, 0m), Isr.CalcularPeriodo(6000m, 30m, finMes: true));
        // 11000 → 11146.67, bajo el tope: 893.63 + 18.66 × 16 % = 896.62 → 884.82, menos 535.65.
        Assert.Equal(new ResultadoIsr(884.82m, 535.65m, 349.17m), Isr.CalcularPeriodo(11000m, 30m, finMes: true));
        // 11400 → 11552, sobre el tope: 893.63 + 423.99 × 16 % = 961.47 → 948.82, sin subsidio.
        Assert.Equal(new ResultadoIsr(948.82m, 0m, 948.82m), Isr.CalcularPeriodo(11400m, 30m, finMes: true));
    }

    [Fact]
    public void SimuladorAjustes_Aumento()
    {
        // Antes: ISR 79.51. Después: 2000 / 15 × 30.4 = 4053.33 → 225.9861; × 15 / 30.4 = 111.51.
        var r = new SimuladorAjustes(Isr).Aplicar(1500m, 15m, false, 1400m, 500m, 500m, 0m);
        Assert.Equal((79.51m, 111.51m, 32.00m), (r.IsrDeducAntes, r.IsrDeducDespues, r.DeltaIsr));
        Assert.Equal((468m, 1868m), (r.DeltaNeto, r.NetoDespues));
        Assert.Equal((15m, 515m), (r.DeltaIsn, r.DeltaCostoPatron));

        // La gravable no baja de cero.
        var baja = new SimuladorAjustes(Isr).Aplicar(100m, 15m, false, 100m, -500m, -500m, 0m);
        Assert.Equal((0m, 0m), (baja.GravableDespues, baja.IsrDeducDespues));
    }
}
