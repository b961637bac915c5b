/*
 * Builds dashboard advice cards from sales, collection and overdue metrics. Each rule is gated by
 * a visibility flag, and a fallback card means a non-null metrics object always yields at least
 * one item.
 */
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

public static class TableroClienteAnalisis
{
    public sealed record Recomendacion(string Tono, string Icono, string Titulo, string Texto);

    public static IReadOnlyList<Recomendacion> Recomendaciones(
        DashboardMetrics? m,
        bool verCompras,
        bool verPagos,
        bool verVencido,
        bool verContraRecibos)
    {
        var lista = new List<Recomendacion>();
        if (m is null) return lista;

        if (verCompras && m.VentasMesAnteriorAnio > 0)
        {
            // This is the percentage change against the same month of the prior year; sales of 97
            // against 100 give -3, which reaches the drop threshold of -3.
            var cambio = (m.VentasMes - m.VentasMesAnteriorAnio) * 100 / m.VentasMesAnteriorAnio;
            var periodoCambio = m.EsComparativoMTD ? __f.__s(4941) : "";
            // Changes above -3 up to 10 inclusive add no card. A drop is printed as an absolute
            // value, so -5 shows as 5.
            if (cambio <= -3)
                lista.Add(new Recomendacion(__f.__s(3978), __f.__s(11650), __f.__s(11651), $"{__f.__s(11652)}{Math.Abs(cambio):0.#}{__f.__s(11653)}{periodoCambio}{__f.__s(8915)}"));
            else if (cambio > 10)
                lista.Add(new Recomendacion(__f.__s(3979), __f.__s(3453), __f.__s(11654), $"{__f.__s(11652)}{cambio:0.#}{__f.__s(11655)}{periodoCambio}{__f.__s(8915)}"));
        }

        // Both flags are required because the ratio mixes collections with sales; 60 collected on
        // 100 sold gives 0.6, below 0.7.
        if (verPagos && verCompras && m.VentasMes > 0 && m.CobranzaMes / m.VentasMes < 0.7m)
            lista.Add(new Recomendacion(__f.__s(3978), __f.__s(5249), __f.__s(11656), __f.__s(11657)));

        if (verVencido && m.SaldoVencidoFacturas > 0)
            lista.Add(new Recomendacion(__f.__s(3977), __f.__s(11658), __f.__s(11659), __f.__s(11660)));

        if (verContraRecibos)
        {
            var total = m.SaldoVigenteCR + m.SaldoVencidoCR;
            // With 30 overdue and 70 current the ratio is 0.3, above 0.2, and a zero total skips
            // the division.
            if (total > 0 && m.SaldoVencidoCR / total > 0.2m)
                lista.Add(new Recomendacion(__f.__s(3977), __f.__s(5760), __f.__s(11661), __f.__s(11662)));
        }

        if (lista.Count == 0)
            lista.Add(new Recomendacion(__f.__s(3979), __f.__s(3069), __f.__s(11663), __f.__s(11664)));

        return lista;
    }
}
