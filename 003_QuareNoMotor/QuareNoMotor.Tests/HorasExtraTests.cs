using QuareNo.Motor.Fiscal;
using Xunit;

namespace QuareNoMotor.Tests;

public class HorasExtraTests
{
    private static IncidenciaHoraExtra Inc(int dia, string tipo, decimal hmm) => new(new DateTime(2026, 1, dia, 9, 0, 0), tipo, hmm);

    [Fact]
    public void DoblesYTriples()
    {
        // Sueldo 400 / 8 h = 50 la hora. Dobles 4 + 2.5 (2.30), triple 1 (dom), sencilla 2 (fest).
        var r = HorasExtraCalculator.Calcular(new[]
        {
            Inc(5, "Doble", 4.00m), Inc(6, "", 2.30m), Inc(7, " dom trab ", 1.00m), Inc(8, "FEST TRAB", 2.00m),
        }, sueldoDiario: 400m, horasTurno: 8m, salarioMinimo: 300m, umaDiaria: 100m);
        // (2 + 6.5×2 + 1×3) × 50 = 900; elegible (3 + 2.5) × 2 × 50 = 550; exento 550 / 2 = 275.
        Assert.Equal(new ResultadoHorasExtra(900m, 625m, 275m, 350m, 550m, 9.5m, 9.30m), r);
    }

    [Fact]
    public void Limites_TresDiasDeTresHoras_YTopeDeCincoUma()
    {
        var dias = new[] { Inc(5, "", 4m), Inc(6, "", 2m), Inc(7, "", 1m), Inc(8, "", 5m) };
        // Sólo cuentan los tres primeros días, con 3 h cada uno: 3 + 2 + 1 = 6 h → 600 elegibles de 1200.
        var r = HorasExtraCalculator.Calcular(dias, 400m, 8m, 300m, umaDiaria: 50m);
        Assert.Equal((1200m, 600m, 600m), (r.Total, r.Elegible, r.NoElegible));
        // Exento: mitad (300) topada a 5 UMA por semana = 250; con 2 semanas el tope es 500.
        Assert.Equal(250m, r.Exento);
        Assert.Equal(300m, HorasExtraCalculator.Calcular(dias, 400m, 8m, 300m, 50m, semanasPeriodo: 2m).Exento);
        // Con salario mínimo (37.50 la hora) todo lo elegible es exento: 6 × 2 × 37.50 = 450.
        Assert.Equal(450m, HorasExtraCalculator.Calcular(dias, 300m, 8m, 300m, 50m).Exento);
        // Dos capturas del mismo día se suman antes del tope diario: 2 + 2 → 3.
        Assert.Equal(300m, HorasExtraCalculator.Calcular(new[] { Inc(5, "", 2m), Inc(5, "", 2m) }, 400m, 8m, 300m, 100m).Elegible);
        // Turno no positivo vuelve a 8 h.
        Assert.Equal(1200m, HorasExtraCalculator.Calcular(dias, 400m, 0m, 300m, 50m).Total);
    }

    [Fact]
    public void CapturasVacias_YConversionHmm()
    {
        Assert.Equal(default, HorasExtraCalculator.Calcular(new[] { Inc(5, "", 0m) }, 400m, 8m, 300m, 100m));
        Assert.Equal(default, HorasExtraCalculator.Calcular(new[] { Inc(5, "", 2m) }, 0m, 8m, 300m, 100m));
        Assert.Equal(default, HorasExtraCalculator.Calcular(null!, 400m, 8m, 300m, 100m));
        Assert.Equal(3.5m, HorasExtraCalculator.HmmADecimal(3.30m));
        Assert.Equal(3.00m, HorasExtraCalculator.DecimalAHmm(2.999m));
        Assert.Equal(3.30m, HorasExtraCalculator.DecimalAHmm(3.5m));
    }

    [Fact]
    public void VacacionesLft_PorAnios()
    {
        Assert.Equal(new[] { 0, 0, 12, 20, 22, 22, 24 },
            new[] { -1, 0, 1, 5, 6, 10, 11 }.Select(VacacionesLft.Dias).ToArray());
    }
}
