/*
 * Finds, for one filed movement, the acknowledgement that shows it processed and the latest one
 * that rejected it. Both match type and NSS with case-sensitive ordinal comparison; Operado also
 * needs the same calendar day, while Rechazo narrows by batch or by a reception window.
 */
using EnlaceComercialPro.Modulos.Personal.Servicios;

namespace SynoBex.Modulos.Personal.Servicios;

/// <summary>Cruza los movimientos de la conciliacion contra las constancias del
/// IMSS: la operada donde consta el movimiento y la de su rechazo.</summary>
public static class ConciliacionImss
{
    /// <summary>Margen para llamar rechazo a la constancia de un movimiento.</summary>
    public static readonly TimeSpan Margen = TimeSpan.FromDays(7);

    /// <summary>Constancia operada donde consta el movimiento (tipo, NSS y la
    /// fecha exacta).</summary>
    public static MovimientoConstancia? Operado(IEnumerable<MovimientoConstancia> cons, string tipo, string nss, DateTime fecha) =>
        cons.FirstOrDefault(c => !c.Rechazado && string.Equals(c.Tipo, tipo, StringComparison.Ordinal)
            && string.Equals(c.Nss, nss, StringComparison.Ordinal) && c.Fecha?.Date == fecha.Date);

    /// <summary>Constancia de rechazo mas reciente de un movimiento; con lote, la
    /// del lote que lo contiene, y sin el la recibida desde la generacion del
    /// archivo menos el margen, o desde su creacion.</summary>
    public static MovimientoConstancia? Rechazo(IEnumerable<MovimientoConstancia> cons, string tipo, string nss, DateTime creado, long? lote, DateTime? archivoGenerado)
    {
        IEnumerable<MovimientoConstancia> enc = cons.Where(c =>
            c.Rechazado && string.Equals(c.Tipo, tipo, StringComparison.Ordinal)
            && string.Equals(c.Nss, nss, StringComparison.Ordinal));

        if (lote != null)
        {
            // With a batch number only that batch counts, whatever its reception time.
            enc = enc.Where(c => c.Lote == lote.Value);
        }
        else
        {
            // Without a batch the window opens Margen before the file was generated, or one day
            // before creation when no file time exists.
            DateTime desde = archivoGenerado is { } a ? a - Margen : creado.AddDays(-1);
            // A missing reception counts as MaxValue, so such records always pass the window.
            enc = enc.Where(c => (c.Recepcion ?? DateTime.MaxValue) >= desde);
        }

        // Latest reception first; in descending order null receptions sort last.
        return enc.OrderByDescending(c => c.Recepcion).FirstOrDefault();
    }
}
