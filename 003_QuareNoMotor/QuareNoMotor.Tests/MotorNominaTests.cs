/*
 * Exercises MotorNomina.CalcularRecibo with a weekly ContextoCalculo whose ISR and subsidy come
 * precomputed. Each test reads receipt lines by type code ("P", "D", "T", with "N" for the net
 * line) and by their Conceptos description. Variants are built from the base week with `with`,
 * changing only the fields under test. One test feeds IsrCalculator's result into the engine and
 * SimuladorAjustes to show that both agree on the net ISR.
 */
using QuareNo.Motor;
using QuareNo.Motor.Fiscal;
using QuareNo.Motor.Modelo;
using Xunit;

namespace QuareNoMotor.Tests;

public class MotorNominaTests
{
    // Semana: sueldo 300 × 7 + 1 séptimo, SBC 320 (excedente 20 sobre 3 UMA de 100), ISR 150 precalculado.
    private static readonly ContextoCalculo Semana = new()
    {
        SueldoDiario = 300m, DiasPago = 7m, Septimos = 1, Sbc = 320m, DiasCotizadas = 7m, Uma = 100m,
        PrimaRiesgo = 0.005m, TasasImss = TasasImss.Lss2020(), TasaIsn = 0.03m, Isr = 150m, Subsidio = 0m,
        Infonavit = new CreditoInfonavit(ModoInfonavit.CuotaFija, 1200m, 7m), AhorroInformativo = 100m,
    };

    /// <summary>
    /// Single fails when a description is missing or repeated within its type, so every lookup also
    /// checks uniqueness.
    /// </summary>
    private static decimal Linea(Recibo r, string tipo, string desc) => r.Conceptos.Single(c => c.Tipo == tipo && c.Descripcion == desc).Importe;

    [Fact]
    public void ReciboCompleto()
    {
        var r = new MotorNomina().CalcularRecibo(Semana);

        // The count includes the closing net line and the informative savings line.
        Assert.Equal(19, r.Conceptos.Count);
        Assert.Equal((2100m, 300m), (Linea(r, "P", Conceptos.E1Sueldo), Linea(r, "P", Conceptos.E3Septimos)));
        // Base 320 × 7 = 2240: 0.625 % = 14.00, 1.125 % = 25.20; E&M 20×7×0.4 % + 2240×(0.25 + 0.375) % = 14.56.
        Assert.Equal((14m, 25.20m, 14.56m, 53.76m), (Linea(r, "D", Conceptos.D5_InvVidaObr), Linea(r, "D", Conceptos.D6_CesantiaObr),
            Linea(r, "D", Conceptos.D11_EnfMatObr), Linea(r, "D", Conceptos.TotalImssObr)));
        // Cuota fija INFONAVIT 1200 × 2 / 60 × 7 = 280.
        Assert.Equal(280m, Linea(r, "D", Conceptos.DinfCuotaFija));
        // Patronales: 1.75 %, 3.15 %, E&M 142.80 + 1.54 + 15.68 + 23.52, retiro 2 %, riesgo 0.5 %, guardería 1 %, INFONAVIT 5 %, ISN 3 % de 2400.
        Assert.Equal(new[] { 39.20m, 70.56m, 183.54m, 44.80m, 11.20m, 22.40m, 112m, 72m },
            r.Conceptos.Where(c => c.Tipo == "T").Select(c => c.Importe));
        // Neto: 2400 − (14 + 25.20 + 14.56 + 150 ISR + 0 subsidio + 280); el total IMSS y el ahorro no restan.
        Assert.Equal(1916.24m, r.Neto);
        // The net is also emitted as the last receipt line, with type "N".
        Assert.Equal(("N", 1916.24m), (r.Conceptos[^1].Tipo, r.Conceptos[^1].Importe));
    }

    [Fact]
    public void Subsidio_NoSaleDelPagoDelTrabajador()
    {
        // Semana de 315.04 diarios (6 + 1 séptimo = 2205.28) que cierra el mes: 315.04 × 30.4 = 9577.22 →
        // 371.84 + 3245.16 × 10.88 % = 724.91; × 7 / 30.4 = ISR 166.92; subsidio 535.65 / 30 × 7 = 124.99.
        var isr = new IsrCalculator(TablaIsr.Mensual2026()).CalcularPeriodo(2205.28m, 7m, finMes: true);
        // `with` copies Semana, so SBC 320 and the IMSS base of 2240 stay the same as in
        // ReciboCompleto.
        var r = new MotorNomina().CalcularRecibo(Semana with
        {
            SueldoDiario = 315.04m, DiasPago = 6m, Isr = isr.Isr, Subsidio = isr.Subsidio, Infonavit = null, AhorroInformativo = 0m,
        });
        // The subsidy is listed as a negative deduction, so it lowers total deductions instead of
        // counting as pay.
        Assert.Equal((166.92m, -124.99m), (Linea(r, "D", Conceptos.D2_Isr), Linea(r, "D", Conceptos.P14_Subsidio)));
        // Neto: 2205.28 − 53.76 IMSS − (166.92 − 124.99) = 2109.59.
        Assert.Equal(2109.59m, r.Neto);
        // El simulador toma por ISR el mismo 41.93.
        Assert.Equal(41.93m, new SimuladorAjustes(new IsrCalculator(TablaIsr.Mensual2026())).Aplicar(2205.28m, 7m, true, r.Neto, 0m, 0m, 0m).IsrDeducAntes);
    }

    [Fact]
    public void Infonavit_LegadoPorcentaje_YCesantiaPorFecha()
    {
        // Sin crédito, el % literal: 600 × 7 / 60 = 70. Con fecha, la cesantía sale de la tabla 2023-02 (3.024 %).
        var r = new MotorNomina().CalcularRecibo(Semana with
        {
            Infonavit = null, InfonavitValorPorc = 600m, AhorroInformativo = 0m, FechaPeriodo = new DateOnly(2026, 1, 15),
        });
        Assert.Equal(70m, Linea(r, "D", Conceptos.Dinf_Amort));
        // AhorroInformativo 0 drops the savings line entirely; the base week's 100 adds one.
        Assert.DoesNotContain(r.Conceptos, c => c.Descripcion == Conceptos.D21_Ahorro);
        // The employer base is 320 × 7 = 2240, and 2240 × 3.024 % = 67.737, rounded to 67.74.
        Assert.Equal(67.74m, Linea(r, "T", Conceptos.O6_CesantiaPat));
        // Un crédito que da cero no agrega renglón.
        var sinMonto = new MotorNomina().CalcularRecibo(Semana with { Infonavit = new CreditoInfonavit(ModoInfonavit.Porcentaje, 0m, 7m) });
        // All three INFONAVIT descriptions share the "Crédito INFONAVIT" prefix, so this rules out
        // a line in any mode.
        Assert.DoesNotContain(sinMonto.Conceptos, c => c.Descripcion.StartsWith("Crédito INFONAVIT"));
    }
}
