/*
 * The payroll-period scope that AsistenciaController.ReglasYPermutas.cs sets before measuring a closed period
 * ("the clone must run in the close's scope"), written from that caller: the scope of the current
 * flow. Nothing in the source reads it.
 */
namespace EnlaceComercialPro.Services.Cumplimiento;

internal static class NominaPeriodo
{
    public sealed record Alcance(DateTime Inicio, DateTime Fin, bool Preliminar);

    private static readonly AsyncLocal<Alcance?> actual = new();

    public static Alcance? Actual => actual.Value;

    public static Alcance Preliminar(DateTime inicio, DateTime fin) => new(inicio, fin, true);

    public static void Asignar(Alcance alcance) => actual.Value = alcance;
}
