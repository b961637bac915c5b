/*
 * The calculation rules that AsistenciaController.ReglasYPermutas.cs builds for a closed period, written from
 * that caller: the rule set's fields as the part names them. The working-day factors of a rest-day
 * policy and the pre-payroll variant of the rules show no logic anywhere in the source:
 * compile-only (no factors; the base rules unchanged).
 */
using EnlaceComercialPro.Modulos.Nomina.Log;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class AsistenciaCalculo
{
    public sealed record ReglasCalculo(bool RedondeoBono, int DiasVacaciones, decimal Plan, decimal Plan2,
        bool ConsolidarSFT12 = false);

    /// <summary>Compile-only.</summary>
    internal static (decimal, decimal) FactoresJornada(DescansosPolicy.Politica? politica) => (0m, 0m);

    /// <summary>Compile-only.</summary>
    internal static ReglasCalculo ReglasPrenomina(ReglasCalculo reglas, bool tecnicaDestino, bool acSnapshot) => reglas;
}
