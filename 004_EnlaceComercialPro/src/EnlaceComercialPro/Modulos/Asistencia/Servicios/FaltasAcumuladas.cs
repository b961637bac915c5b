/*
 * Finds the busiest run of distinct absence days that fits within thirty days and reaches into the
 * sixty-day review period. If that run has four or more days, it returns a dismissal-level result.
 * Otherwise it returns an at-risk result when exactly three absences fall in the last thirty days,
 * or null.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>
/// Detección determinista de faltas acumuladas para efectos del artículo 47 de
/// la LFT (terminación por causas imputables al trabajador). Cuenta los d&#237;as
/// de falta sin duplicados y ordenados cronol&#243;gicamente.
/// </summary>
public static partial class FaltasAcumuladas
{
    public const int VentanaDias = 30;
    public const int Causal      = 4;   // tres faltas + 1 = cuatro
    public const int DiasRevisados = 60;

    public const string NivelCausal = "ART47";
    public const string NivelRiesgo = "RIESGO";

    /// <summary>
    /// Eval&#250;a el historial de faltas de un empleado y devuelve la evidencia
    /// del art. 47 o el riesgo proactivo, o <c>null</c> si no aplica.
    /// </summary>
    /// <param name="faltas">
    /// D&#237;as marcados como falta, en cualquier orden y posiblemente con
    /// duplicados; se deduplican y ordenan aqu&#237;.
    /// </param>
    /// <param name="ultimoDia">
    /// &#218;ltimo d&#237;a del historial revisado.
    /// </param>
    public static Resultado? Evaluar(IEnumerable<DateTime> faltas, DateTime ultimoDia)
    {
        var hasta          = ultimoDia.Date;
        var desdeRevision  = hasta.AddDays(-DiasRevisados);

        // Keeps ninety days back (60 + 30), so a run that starts before the review period but ends
        // inside it still counts.
        var candidatos = faltas
            .Select(d => d.Date)
            .Where(d => d <= hasta && d >= desdeRevision.AddDays(-VentanaDias))
            .Distinct()
            .OrderBy(d => d)
            .ToList();

        if (candidatos.Count == 0) return null;

        List<DateTime>? mejor = null;

        for (var i = 0; i < candidatos.Count; i++)
        {
            var fin  = candidatos[i].AddDays(VentanaDias);
            // Each run starts at one absence and takes every later absence up to thirty days on,
            // inclusive. For example, Jan 1, 10, 25 and 31 make four.
            var ventana = candidatos.Skip(i).TakeWhile(d => d <= fin).ToList();

            // Runs that end before the review period starts are ignored.
            if (ventana[^1] < desdeRevision) continue;

            // Because of >=, a tie goes to the later run.
            if (mejor is null || ventana.Count >= mejor.Count) mejor = ventana;
        }

        if (mejor is { Count: >= Causal })
            return new Resultado(NivelCausal, mejor);

        // Riesgo proactivo: tres faltas dentro de la ventana m&#225;s reciente.
        var ultima = candidatos.Where(d => d >= hasta.AddDays(-VentanaDias)).ToList();
        // Four absences in this span would already have returned above, so this check only catches
        // exactly three.
        if (ultima.Count == Causal - 1)
            return new Resultado(NivelRiesgo, ultima);

        return null;
    }

    public sealed record Resultado(string Nivel, IReadOnlyList<DateTime> Fechas)
    {
        public int      Total => Fechas.Count;
        public DateTime Desde => Fechas[0];
        public DateTime Hasta => Fechas[^1];
    }
}
