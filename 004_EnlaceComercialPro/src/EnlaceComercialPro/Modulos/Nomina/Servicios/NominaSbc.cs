/*
 * Computes the integration factor by spreading year-end bonus days and the vacation-premium share
 * over 365 days, then applies it to a daily wage. Example: 15 bonus days, 12 vacation days and a
 * 25% premium give (365 + 15 + 3) / 365 ≈ 1.0493. A wage of 300 then yields 314.79 after rounding
 * half away from zero.
 */
namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

/// <summary>
/// SBC (Salario Base de Cotización) y factor de integración, LFT y LSS.
/// </summary>
public static class NominaSbc
{
    /// <summary>Días del año para prorratear.</summary>
    public const decimal DiasBase = 365;

    /// <summary>Factor de integración.</summary>
    public static decimal FactorIntegracion(decimal diasAguinaldo, decimal diasVacaciones, decimal primaPct)
        => (DiasBase + diasAguinaldo + (primaPct / 100 * diasVacaciones)) / DiasBase;

    /// <summary>Salario diario integrado.</summary>
    public static decimal Sbc(decimal sueldoDiario, decimal diasAguinaldo, decimal diasVacaciones, decimal primaPct)
        => Math.Round(sueldoDiario * FactorIntegracion(diasAguinaldo, diasVacaciones, primaPct), 2, MidpointRounding.AwayFromZero);

    /// <summary>
    /// Prestaciones de ley por antigüedad (QuareNo VacacionesLft): aguinaldo, días de vacaciones y
    /// prima vacacional %. Antes del primer año se integra con los días del primer año.
    /// </summary>
    public static (decimal diasAguinaldo, decimal diasVacaciones, decimal primaPct) DiasPrestacionesPorAntiguedad(int anios)
        => (QuareNo.Motor.Fiscal.VacacionesLft.AguinaldoMinimoDias,
            QuareNo.Motor.Fiscal.VacacionesLft.Dias(Math.Max(1, anios)),
            QuareNo.Motor.Fiscal.VacacionesLft.PrimaMinimaPct);

    /// <summary>Prestaciones mínimas: vacaciones, prima adicional y prima dominical.</summary>
    public static (decimal diasVac, decimal primaVac, decimal primaDom) PrestacionLftMinima(int anios)
    {
        // The cast makes this a decimal division before flooring. For example, 12 years gives 2.4,
        // floored to 2, and any value from 0 to 4 gives 0.
        decimal primaVac = Math.Floor((decimal)anios / 5);
        // Only the middle value depends on anios.
        return (32, primaVac, 58);
    }
}
