/*
 * Clamps the request parameters of the AI usage report and supplies the values it needs for
 * grouping and totals: a day window, a reindex limit, a time-zone offset in minutes and an empty
 * totals row. Out-of-range input falls back to the default, not to the nearest limit.
 */
using System;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Reglas puras de Sistema → Uso IA: ventana de días, tope de reindexado, desfase
/// UTC en minutos y total de fila TOTAL. Sin I/O — decidible y testeable.
/// </summary>
public static class ReglasUsoIa
{
    public const int DiasPorDefecto = 30;
    public const int DiasMax = 365;
    public const int ReindexPorDefecto = 500;
    public const int ReindexMax = 2000;
    public const string MsgError = "Error interno del servidor.";
    public const string MsgSinGemini = "Embeddings requieren Gemini configurado (Configuración → Integraciones).";

    /// <summary>
    /// Zero, negative or above 365 gives 30; e.g. 400 becomes 30, while 365 stays 365.
    /// </summary>
    public static int Dias(int dias)
        => dias <= 0 || dias > DiasMax ? DiasPorDefecto : dias;

    /// <summary>
    /// Same pattern: 2001 becomes 500, not 2000.
    /// </summary>
    public static int MaxReindex(int max)
        => max <= 0 || max > ReindexMax ? ReindexPorDefecto : max;

    /// <summary>
    /// The offset is taken at the given instant, so daylight saving is reflected; a UTC-6 zone
    /// gives -360. The cast drops any fraction of a minute.
    /// </summary>
    public static int OffsetMinutos(TimeZoneInfo zona, DateTime utc)
        => (int)zona.GetUtcOffset(utc).TotalMinutes;

    /// <summary>Fila de totales en cero, para usar como semilla al acumular los registros.</summary>
    public static object TotalVacio() => new
    {
        Llamadas = 0,
        CacheHits = 0,
        Errores = 0,
        CostoUsd = 0m,
        Tokens = 0,
        MsProm = 0
    };
}
