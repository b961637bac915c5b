/*
 * The regional entitlement (holidays and holiday premium by site) that AsistenciaController.ReglasYPermutas.cs
 * reads, written from that caller. How the regional settings are parsed and which entitlement
 * applies to a day or a site show no logic anywhere in the source: compile-only, finding none, so
 * the caller keeps its own default.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

internal static class RegionalCalculo
{
    public sealed class Parametros
    {
        public decimal Vacaciones { get; set; }
        public decimal PrimaVacacional { get; set; }
    }

    public readonly record struct Derecho(Parametros Parametros);

    public sealed record Plano(Parametros Parametros, IReadOnlyList<string> TramosLabel);

    /// <summary>Compile-only.</summary>
    public static Plano ParsearRaw(string? ra) => new(new Parametros(), Array.Empty<string>());

    /// <summary>Compile-only.</summary>
    public static Derecho? DerechoParaDia(Parametros parametros, IReadOnlyList<string> tramos, DateTime dia) => null;

    /// <summary>Compile-only.</summary>
    public static Derecho? DerechoPorRef(string? ra, string? centro, DateTime hoy) => null;
}
