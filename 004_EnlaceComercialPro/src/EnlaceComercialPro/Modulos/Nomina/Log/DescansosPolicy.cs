/*
 * The rest-day policy that AsistenciaController.ReglasYPermutas.cs reads, written from that caller. The policy's
 * rules (which Sunday rule applies from when, what a resolved policy holds) show no logic anywhere
 * in the source: compile-only, resolving no policy.
 */
namespace EnlaceComercialPro.Modulos.Nomina.Log;

internal static class DescansosPolicy
{
    public const int CambioDomingoUtcSeg = 0;
    public const int DomIdOriginal = 0;
    public const int DomIdNuevo = 0;

    public sealed class Politica { }

    /// <summary>Compile-only.</summary>
    public static Politica? Resolver(string? ra) => null;

    /// <summary>Compile-only.</summary>
    public static Politica? ResolverConReconocimiento(string? ra, int domingoId) => null;
}
