/*
 * Computes statutory vacation days from completed years of service and holds the minimum vacation
 * premium percentage and the minimum year-end bonus days.
 */
namespace QuareNo.Motor.Fiscal;

/// <summary>
/// Vacaciones según LFT (México).
/// </summary>
public static class VacacionesLft
{
    /// <summary>Días de vacaciones por año de servicio (LFT vigente tras reforma 2023).</summary>
    public static int Dias(int aniosServicio)
    {
        // Zero or negative years of service yield no vacation days.
        if (aniosServicio <= 0) return 0;
        // Years one to five add two days each, from 12 at one year up to 20 at five.
        if (aniosServicio <= 5) return 10 + 2 * aniosServicio;
        // A partir del sexto, sube 2 días cada 5 años
        return 22 + 2 * ((aniosServicio - 6) / 5);
    }

    /// <summary>Prima vacacional mínima: 25% del salario de los días de vacaciones tomados.</summary>
    public const decimal PrimaMinimaPct = 25m;

    /// <summary>Aguinaldo mínimo LFT = 15 días de salario.</summary>
    public const decimal AguinaldoMinimoDias = 15m;
}
