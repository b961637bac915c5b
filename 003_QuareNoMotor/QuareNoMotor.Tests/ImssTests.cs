/*
 * Checks the IMSS calculators with fixed inputs and hand-worked amounts. ImssCalculator takes the
 * SBC, the days, the absences, the incapacity days, the UMA, the risk premium and a TasasImss set,
 * and returns worker and employer quotas. CesantiaPatronal.Vigente picks a dated rate table by
 * date and border zone, and the table's Tasa picks a band. InfonavitCalculator turns a credit mode
 * and value into an amortization for a number of days.
 */
using QuareNo.Motor.Fiscal;
using Xunit;

namespace QuareNoMotor.Tests;

public class ImssTests
{
    [Fact]
    public void CuotasObreroPatronales()
    {
        // SBC 500, 15 días, 1 ausencia, 2 incapacidad: netos 13 (base 6500), E&M 14 (base 7000), excedente 200.
        var r = new ImssCalculator().Calcular(500m, 15m, 1m, 2m, 100m, 0.005m, TasasImss.Lss2020());
        // 6500 × 0.625 % = 40.63; 6500 × 1.125 % = 73.13; 200×14×0.4 % + 7000×0.25 % + 7000×0.375 % = 54.95.
        Assert.Equal((40.63m, 73.13m, 54.95m, 168.71m), (r.D5_InvVidaObr, r.D6_CesantiaObr, r.D11_EnfMatObr, r.D52_TotalObr));
        // 6500×1.75 %; 6500×3.15 %; 100×20.4 %×14 + 200×14×1.1 % + 7000×0.7 % + 7000×1.05 % = 438.90.
        Assert.Equal((113.75m, 204.75m, 438.90m), (r.O5_InvVidaPat, r.O6_CesantiaPat, r.O7_EnfMatPat));
        // The same 6500 net base is used here: 2 % = 130, 0.5 % = 32.5, 5 % = 325 and 1 % = 65.
        Assert.Equal((130m, 32.5m, 325m, 65m), (r.O89_Retiro, r.O93_Riesgo, r.O97_Infonavit, r.O98_Guarderia));
    }

    [Fact]
    public void SinDiasNetos_NoHayCuotaObrera_PeroSiCuotaFijaPatronal()
    {
        // With these inputs no net days remain, so the worker quotas and employer invalidity are
        // zero. Enfermedad y maternidad still charges the employer for the 2 days it counts.
        var r = new ImssCalculator().Calcular(500m, 5m, 2m, 5m, 100m, 0.005m, TasasImss.Lss2020());
        Assert.Equal(0m, r.D52_TotalObr);
        Assert.Equal(0m, r.O5_InvVidaPat);
        // E&M sobre 2 días: 100×20.4 %×2 + 200×2×1.1 % + 1000×0.7 % + 1000×1.05 % = 62.70.
        Assert.Equal(62.70m, r.O7_EnfMatPat);
    }

    [Fact]
    public void CesantiaPatronal_TablaPorFechaZonaYBanda()
    {
        // A date before the first table row yields null, not a default rate.
        Assert.Null(CesantiaPatronal.Vigente(new DateOnly(2016, 12, 31), false));
        // La fecha de inicio ya está vigente.
        Assert.Equal(new DateOnly(2023, 2, 1), CesantiaPatronal.Vigente(new DateOnly(2023, 2, 1), false)!.Desde);
        // A date inside January 2023 resolves to the row that starts on 2023-01-01.
        Assert.Equal(new DateOnly(2023, 1, 1), CesantiaPatronal.Vigente(new DateOnly(2023, 1, 31), false)!.Desde);
        var frontera = CesantiaPatronal.Vigente(new DateOnly(2026, 1, 1), true)!;
        Assert.True(frontera.Frontera);
        // Bandas 0 / 8.8020 / 44.0100; el límite pertenece a la banda que abre.
        Assert.Equal(0.030000m, frontera.Tasa(-1m));
        // Just below the boundary still takes the lower band's rate.
        Assert.Equal(0.030200m, frontera.Tasa(44.0099m));
        Assert.Equal(0.030240m, frontera.Tasa(44.01m));

        // Con tabla, la tasa patronal sale de la banda: 6500 × 3.024 % = 196.56.
        var t = TasasImss.LssReforma(new DateOnly(2026, 1, 1));
        // The same inputs give 204.75 with the fixed Lss2020 rate and 196.56 with the band rate
        // from LssReforma.
        Assert.Equal(196.56m, new ImssCalculator().Calcular(500m, 15m, 1m, 2m, 100m, 0.005m, t).O6_CesantiaPat);
    }

    [Fact]
    public void Infonavit_PorModo_YTopeSalarioMinimo()
    {
        var calc = new InfonavitCalculator();
        // Porcentaje: 0.25 × 300 = 75 al mes × 30 = 2250.
        Assert.Equal(new InfonavitResult(2250m, 75m, false), calc.Calcular(ModoInfonavit.Porcentaje, 0.25m, 300m, 30m));
        // Salario mínimo: tope 20 % × 300 × 30 = 1800.
        Assert.Equal(new InfonavitResult(1800m, 75m, true), calc.Calcular(ModoInfonavit.Porcentaje, 0.25m, 300m, 30m, esSalarioMinimo: true));
        // Cuota fija: 1200 × 2 / 60 = 40 × 7 = 280.
        Assert.Equal(280m, calc.Calcular(ModoInfonavit.CuotaFija, 1200m, 300m, 7m).Amortizacion);
        // Factor de descuento: 2 × 100 (UMI) × 2 / 60 × 30 = 200.
        Assert.Equal(200m, calc.Calcular(ModoInfonavit.FactorDescuento, 2m, 300m, 30m, umi: 100m).Amortizacion);
        // A zero-day bimester yields zero amortization instead of dividing by zero.
        Assert.Equal(0m, calc.Calcular(ModoInfonavit.CuotaFija, 1200m, 300m, 7m, diasBimestre: 0m).Amortizacion);
        Assert.Equal(0.0134m, InfonavitCalculator.FactorPorcReducido(1.0m, 0.1002m));
        Assert.Equal(0.1m, InfonavitCalculator.FactorPorcReducido(0.5m, 0.1m));
    }
}
