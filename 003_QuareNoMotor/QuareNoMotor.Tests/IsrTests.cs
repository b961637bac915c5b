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
        // 20000 / 15 × 30.4 = 40533.33 → 5447.02 + 5613.11 × 23.52 % = 6767.22; × 15 / 30.4 = 3339.09.
        var r = Isr.CalcularPeriodo(20000m, 15m, finMes: true);
        Assert.Equal(3339.09m, r.Isr);
        Assert.Equal(267.83m, r.Subsidio);
        Assert.Equal(0m, r.IsrNeto);
        // Un subsidio mensual propio cambia el prorrateo: 300 / 30 × 15 = 150.
        Assert.Equal(150m, new IsrCalculator(TablaIsr.Mensual2026(), 300m).CalcularPeriodo(20000m, 15m, true).Subsidio);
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
