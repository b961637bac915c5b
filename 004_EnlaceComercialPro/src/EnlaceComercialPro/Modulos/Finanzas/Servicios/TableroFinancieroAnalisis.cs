/*
 * Turns dashboard figures into a year-over-year percentage, a goal tone and advice cards.
 * Recomendaciones uses Variacion and checks sales against last year, then collections against
 * sales, then overdue balance, each gated by the caller's view flags, and falls back to one stable
 * card.
 */
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios;

public static class TableroFinancieroAnalisis
{
    /// <summary>
    /// Rounds to a whole percent, e.g. 110 against 100 gives 10; a prior value of zero or less
    /// gives null.
    /// </summary>
    public static decimal? Variacion(decimal actual, decimal anterior)
        => anterior <= 0 ? null : Math.Round((actual - anterior) * 100m / anterior, 0, MidpointRounding.AwayFromZero);

    /// <summary>
    /// Negative values fall into bajo; exactly 100 or more is listo.
    /// </summary>
    public static string TonoMeta(decimal porcentaje) => porcentaje switch
    {
        < 40 => "bajo",
        < 70 => "medio",
        < 100 => "alto",
        _ => "listo",
    };

    public sealed record Recomendacion(string Tono, string Icono, string Titulo, string Texto);

    public static IReadOnlyList<Recomendacion> Recomendaciones(DashboardMetrics m, bool verVentas, bool verCobranza)
    {
        var resultado = new List<Recomendacion>();
        // A null metrics object returns an empty list, without the stable card.
        if (m is null) return resultado;

        if (verVentas && Variacion(m.VentasMes, m.VentasMesAnteriorAnio) is { } diferencia)
        {
            var periodo = m.EsComparativoMTD ? " en igual avance del mes" : "";
            // Changes from -5 to 5 inclusive add no card; the whole-number value prints as, e.g.,
            // 12.0.
            if (diferencia < -5)
                resultado.Add(new("bajo", "📉", "Ventas por debajo del año pasado",
                    $"Van {Math.Abs(diferencia):0.0} % abajo{periodo}."));
            else if (diferencia > 5)
                resultado.Add(new("listo", "📈", "Ventas por encima del año pasado",
                    $"Van {diferencia:0.0} % arriba{periodo}."));
        }

        // The VentasMes check avoids dividing by zero.
        if (verVentas && verCobranza && m.VentasMes > 0 && m.CobranzaMes / m.VentasMes < 0.7m)
            resultado.Add(new("medio", "💵", "Hay más venta que cobro",
                "La cobranza todavía está atrás de las ventas del periodo. Separa las facturas con compromiso de pago y da seguimiento directo, especialmente a los primeros saldos."));

        if (verCobranza && m.SaldoVencidoFacturas > 50_000m)
            resultado.Add(new("bajo", "⏳", "Hay dinero vencido por cobrar",
                "Revisa facturas con días de vencimiento y clientes críticos. El pendiente vive en Control de Gestión → Reporte de Cobranza."));

        if (resultado.Count == 0)
            resultado.Add(new("listo", "✅", "Panorama estable",
                "No se detectaron alertas importantes en este momento. Si cambia alguna meta o la fecha de cobro, actualiza la etapa en Control de Gestión."));

        return resultado;
    }
}
