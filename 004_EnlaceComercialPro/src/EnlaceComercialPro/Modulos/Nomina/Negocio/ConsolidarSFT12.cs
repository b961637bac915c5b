/*
 * The SFT12 consolidation switch that AsistenciaController.ReglasYPermutas.cs reads, written from that caller;
 * its rule shows no logic anywhere in the source: compile-only.
 */
namespace EnlaceComercialPro.Modulos.Nomina.Negocio;

internal static class ConsolidarSFT12
{
    /// <summary>Compile-only.</summary>
    public static bool UsarConsolidacionHistorica(DateTime finPeriodo, DateTime hoy) => false;
}
