/*
 * Server-side rules GuardarViaje applies to a trip before saving it: the cost projection (the same
 * engine as the freight quote, CotizadorFletesService.CalcularProyeccionViaje) and the text clean-up
 * that holds each field to its column.
 */
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public static class TmsReglas
{
    /// <summary>
    /// Proyección del viaje con los factores de la cotización; <paramref name="forzarCombustible"/>
    /// sustituye el combustible calculado en la base del % del operador.
    /// </summary>
    public static ProyeccionViajeServidor Proyeccion(TmsViaje v, TmsConfig cfg, decimal margenPct, decimal? forzarCombustible = null)
        => CotizadorFletesService.CalcularProyeccionViaje(v, cfg, margenPct, forzarCombustible);

    /// <summary>Recorta a <paramref name="max"/> caracteres; null queda null.</summary>
    public static string? Trunc(string? s, int max) => s == null ? null : (s.Length <= max ? s : s.Substring(0, max));

    public static string MayusTodos(string? s) => (s ?? "").ToUpperInvariant();

    /// <summary>La referencia capturada, o <paramref name="porDefecto"/> si viene vacía.</summary>
    public static string EnsureReferenciaReal(string? referencia, string porDefecto)
        => string.IsNullOrWhiteSpace(referencia) ? porDefecto : referencia.Trim();
}
