using QuareNo.Motor.Fiscal;
using Xunit;

namespace QuareNoMotor.Tests;

public class FiniquitoTests
{
    // UMA 100, salario mínimo 250 (tope de prima de antigüedad 500).
    private static readonly FiniquitoCalculator Calc = new(TablaIsr.Mensual2026(), 100m, 250m);
    private static readonly DateTime Ingreso = new(2023, 7, 1), Baja = new(2026, 6, 30);

    private static FiniquitoResultado Finiquito(bool liquidacion) => Calc.Calcular(
        sueldoDiario: 300m, salarioDiarioIntegrado: 320m, Ingreso, Baja, liquidacion,
        diasAguinaldo: 15m, diasVacacionesPendientes: 10m, diasSalarioPendiente: 5m,
        infonavit: 500m, fonacot: -5m, sbcImss: 300m, diasCotizadosImss: 15m);

    [Fact]
    public void Finiquito_Renuncia()
    {
        var r = Finiquito(liquidacion: false);
        // 1095 días, 2 aniversarios, 3 años de exención (27000 de tope para indemnizaciones).
        Assert.Equal((1095, 2, 3.00m), (r.AntiguedadDias, r.AniosCompletos, r.AntiguedadAnios));
        // Sueldo 5×300; aguinaldo 15×181/365×300 (exento ≤ 3000); vacaciones 10×300; prima 25 % (exenta ≤ 1500);
        // prima de antigüedad 12 × 3 años × 300 (exenta).
        Assert.Equal(new[] { 1500m, 2231.51m, 3000m, 750m, 10800m }, r.Conceptos.Select(c => c.Total));
        Assert.Equal((18281.51m, 13781.51m, 4500m), (r.TotalPercepciones, r.TotalExento, r.TotalGravable));
        // ISR de 4500 mensuales: 14.32 + 3753.95 × 6.40 % = 254.57.
        Assert.Equal(254.57m, r.Isr);
        // IMSS obrero sobre 300 × 15: 28.13 + 50.63 + 28.13 = 106.89; FONACOT negativo no genera renglón.
        Assert.Equal(106.89m, r.Imss);
        Assert.Equal(new[] { 254.57m, 106.89m, 500m }, r.Deducciones.Select(d => d.Total));
        Assert.Equal((861.46m, 17420.05m), (r.TotalDeducciones, r.Neto));
        Assert.True(r.PrimaAntiguedadPagada && r.PrimaAntiguedadLegalNoAplica);
    }

    [Fact]
    public void Liquidacion_ExencionRepartidaEnOrden()
    {
        var r = Finiquito(liquidacion: true);
        // 90 × SDI 320 = 28800: toma 27000 exentos, la prima de antigüedad queda gravada completa.
        var indemn = r.Conceptos.Where(c => c.Total is 28800m or 10800m).Select(c => (c.Exento, c.Gravable));
        Assert.Equal(new[] { (27000m, 1800m), (0m, 10800m) }, indemn);
        // 12600 × tasa efectiva de 9000 (662.111872 / 9000) = 926.96, más 254.57 ordinario.
        Assert.Equal((12600m, 926.96m + 254.57m, 0.073568m), (r.GravableSeparacion, r.Isr, r.TasaEfectivaIsr));
        Assert.Equal(47081.51m - (1181.53m + 106.89m + 500m), r.Neto);
        Assert.False(r.PrimaAntiguedadLegalNoAplica);
    }

    [Fact]
    public void PrimaAntiguedad_TopeYCasoLegal()
    {
        // Sueldo 600 topado a 2 × 250 = 500: 12 × 3 × 500 = 18000.
        var r = Calc.Calcular(600m, 0m, Ingreso, Baja, false, 0m, 0m, 0m);
        Assert.Equal(18000m, Assert.Single(r.Conceptos).Total);
        // Sólo legal: sin liquidación ni 15 años no se paga.
        Assert.Empty(Calc.Calcular(600m, 0m, Ingreso, Baja, false, 0m, 0m, 0m, primaAntiguedadSoloLegal: true).Conceptos);
        Assert.Single(Calc.Calcular(600m, 0m, new DateTime(2011, 6, 30), Baja, false, 0m, 0m, 0m, primaAntiguedadSoloLegal: true).Conceptos);
        // Más de 182 días de residuo cuentan un año de exención más.
        Assert.Equal((0, 3, 4), (FiniquitoCalculator.AniosExencionIsr(0), FiniquitoCalculator.AniosExencionIsr(1277), FiniquitoCalculator.AniosExencionIsr(1278)));
    }

    [Fact]
    public void Vacaciones_TablaLft()
    {
        Assert.Equal(new[] { 12m, 14m, 20m, 22m }, new[] { 1, 2, 5, 10 }.Select(FiniquitoCalculator.DiasVacacionesLft));
        // 2 años cumplidos y 364 días del tercero: 16 × 364 / 365 = 15.96, más los 14 del segundo año.
        Assert.Equal((15.96m, 29.96m), (FiniquitoCalculator.VacacionesProporcionalesLft(Ingreso, Baja), FiniquitoCalculator.VacacionesDevengadasLft(Ingreso, Baja)));
    }

    [Fact]
    public void BajaAntesDelIngreso_YNetoNegativo()
    {
        var r = Calc.Calcular(300m, 0m, Baja, Ingreso, false, 15m, 0m, 0m, otrosDescuentos: 100m);
        Assert.Equal((0, 0), (r.AntiguedadDias, r.AniosCompletos));
        Assert.Equal((0m, -100m), (r.TotalPercepciones, r.Neto));
    }
}
