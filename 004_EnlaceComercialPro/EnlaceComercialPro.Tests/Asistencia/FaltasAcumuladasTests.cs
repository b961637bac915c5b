/*
 * Drives FaltasAcumuladas.Evaluar with lists of absence days and a review date, and feeds
 * ActaFaltasFormato.Html the same kind of list. The tests check when absences count as grounds, as
 * risk, or not at all.
 */
using EnlaceComercialPro.Modulos.Asistencia.Servicios;

namespace EnlaceComercialPro.Tests.Asistencia;

public class FaltasAcumuladasTests
{
    [Fact]
    public void Cuatro_faltas_en_treinta_dias_son_causal_y_tres_recientes_son_riesgo()
    {
        // Five entries with the last day repeated give a Total of 4, so a duplicate day counts
        // once, and four absences within 30 days reach the grounds level.
        var causal = FaltasAcumuladas.Evaluar(
            [new(2026, 1, 1), new(2026, 1, 10), new(2026, 1, 25), new(2026, 1, 31), new(2026, 1, 31)], new DateTime(2026, 2, 1));
        Assert.Equal(FaltasAcumuladas.NivelCausal, causal!.Nivel);
        Assert.Equal(4, causal.Total);

        // Three absences five days apart, the last two days before the review, reach the risk
        // level.
        var riesgo = FaltasAcumuladas.Evaluar([new(2026, 1, 20), new(2026, 1, 25), new(2026, 1, 30)], new DateTime(2026, 2, 1));
        Assert.Equal(FaltasAcumuladas.NivelRiesgo, riesgo!.Nivel);
    }

    [Fact]
    public void Faltas_separadas_o_fuera_de_la_revision_no_cuentan()
    {
        // Two absences 19 days apart return null rather than a low level.
        Assert.Null(FaltasAcumuladas.Evaluar([new(2026, 1, 1), new(2026, 1, 20)], new DateTime(2026, 2, 1)));
        // Four consecutive days months before the review fall outside the window and return null;
        // an empty list also returns null.
        Assert.Null(FaltasAcumuladas.Evaluar(
            [new(2025, 9, 1), new(2025, 9, 2), new(2025, 9, 3), new(2025, 9, 4)], new DateTime(2026, 2, 1)));
        Assert.Null(FaltasAcumuladas.Evaluar([], new DateTime(2026, 2, 1)));
    }

    [Fact]
    public void Acta_avisa_cuatro_faltas_en_treinta_dias_aunque_haya_otra_despues()
    {
        // Four consecutive days, then a fifth absence about two months later: the document still
        // states the 30-day grouping.
        var html = ActaFaltasFormato.Html(new ActaFaltasFormato.Datos("Empresa", "Ana", "Cajera", "Centro", "7",
            [new(2026, 3, 2), new(2026, 3, 3), new(2026, 3, 4), new(2026, 3, 5), new(2026, 5, 11)], new DateTime(2026, 5, 12)));

        Assert.Contains("agrupadas dentro de un mismo periodo de 30 días", html);
    }
}
