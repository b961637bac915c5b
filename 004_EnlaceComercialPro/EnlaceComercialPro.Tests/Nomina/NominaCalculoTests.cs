/*
 * Tests the integrated daily wage (SBC) figures by seniority, the vacation-days table, and the
 * merging of a payroll close with its sibling closes. The Combinar tests share one rule set and
 * one employee E1, and cover summed payments, de-duplicated incidents, bonuses paid only once and
 * punctuality withheld for accumulated late arrivals.
 */
using EnlaceComercialPro.Modulos.Nomina.Servicios;

namespace EnlaceComercialPro.Tests.Nomina;

public class NominaSbcTests
{
    [Fact]
    public void SbcDeUnAnio_IntegraAguinaldoVacacionesYPrimaDeLey()
    {
        // One year of seniority gives 15 days of aguinaldo, 12 of vacation and a 25% vacation
        // premium.
        var (ag, vac, prima) = NominaSbc.DiasPrestacionesPorAntiguedad(1);
        Assert.Equal((15m, 12m, 25m), (ag, vac, prima));
        // (365 + 15 + 25% de 12) / 365 = 383 / 365; 300 × 383 / 365 = 314.7945…
        Assert.Equal(383m / 365m, NominaSbc.FactorIntegracion(ag, vac, prima));
        // The SBC is rounded to cents: 314.7945… becomes 314.79.
        Assert.Equal(314.79m, NominaSbc.Sbc(300m, ag, vac, prima));
    }

    [Fact]
    public void AntesDelPrimerAnio_SeIntegraConLosDiasDelPrimero()
        => Assert.Equal(12m, NominaSbc.DiasPrestacionesPorAntiguedad(0).diasVacaciones);

    [Fact]
    public void DelSextoAnio_LasVacacionesSubenDeCincoEnCinco()
    {
        Assert.Equal(22m, NominaSbc.DiasPrestacionesPorAntiguedad(6).diasVacaciones);
        Assert.Equal(24m, NominaSbc.DiasPrestacionesPorAntiguedad(11).diasVacaciones);
    }

    [Fact]
    public void PrestacionesUsaLaTablaDeVacacionesLft()
        => Assert.Equal(20, PrestacionesService.DiasVacaciones(5));
}

public class CierresCombinadosTests
{
    /// <summary>
    /// The tests below show concepts 10 and 11 treated as bonuses, 11 as the punctuality bonus, and
    /// 4 as the late-arrival tolerance.
    /// </summary>
    private static readonly CierresCombinados.Reglas Reglas = new(new[] { 10, 11 }, 11, 4);
    private static readonly DateTime Dia = new(2026, 3, 2);

    /// <summary>
    /// Each part has the single employee E1 and a configurable late-arrival count.
    /// </summary>
    private static CierresCombinados.Parte Parte(int id, CierresCombinados.Inc[] incs, CierresCombinados.Pago[] pagos, int retardos = 0)
        => new(id, incs, pagos, new[] { "E1" }, new Dictionary<string, int> { ["E1"] = retardos });

    [Fact]
    public void CombinaUnCierreHermano_SumaPagosYQuitaIncidenciasRepetidas()
    {
        // The sibling's "e1 "/"falta " entry at 14:00 matches the 08:00 FALTA once trimmed and
        // compared without case on the same day, so only RETARDO is added.
        var actual = Parte(1, new[] { new CierresCombinados.Inc("E1", "FALTA", 1, Dia.AddHours(8)) },
                              new[] { new CierresCombinados.Pago("E1", 'P', 1, 100m), new CierresCombinados.Pago("E1", 'P', 10, 50m) });
        var hermano = Parte(2, new[] { new CierresCombinados.Inc("e1 ", "falta ", 1, Dia.AddHours(14)), new CierresCombinados.Inc("E1", "RETARDO", 1, Dia) },
                               new[] { new CierresCombinados.Pago("E1", 'P', 1, 80m) });

        // The current close is also listed among the siblings but is skipped, so only close 2 is
        // reported as used.
        var r = CierresCombinados.Combinar(actual, new[] { hermano, actual }, Reglas);

        Assert.Equal(new[] { "E1" }, r.Combinados);
        Assert.Equal(new[] { 2 }, r.CierresUsados);
        Assert.Equal(new[] { "FALTA", "RETARDO" }, r.Incidencias.Select(i => i.Tipo));
        // Concept 1 is not a bonus, so its amounts are summed: 100 + 80 = 180.
        Assert.Equal(180m, r.Pagos.Single(p => p.Numero == 1).Importe);
        // Bono que solo trae uno de los cierres: se paga una vez, al mayor importe.
        Assert.Equal(50m, r.Pagos.Single(p => p.Numero == 10).Importe);
    }

    [Fact]
    public void BonoEnTodosLosCierres_NoSeVuelveAPagar()
    {
        // When every close already pays bonus 10, the merged result leaves it out.
        var a = Parte(1, [], new[] { new CierresCombinados.Pago("E1", 'P', 10, 50m) });
        var b = Parte(2, [], new[] { new CierresCombinados.Pago("E1", 'P', 10, 70m) });
        var r = CierresCombinados.Combinar(a, new[] { b }, Reglas);
        Assert.DoesNotContain(r.Pagos, p => p.Numero == 10);
    }

    [Fact]
    public void BonoDeUnCierreSinHermanos_SePaga()
    {
        var a = Parte(1, [], new[] { new CierresCombinados.Pago("E1", 'P', 10, 50m) });
        var r = CierresCombinados.Combinar(a, [], Reglas);
        Assert.Equal(50m, r.Pagos.Single(p => p.Numero == 10).Importe);
    }

    /// <summary>
    /// Late arrivals are summed across closes: 2 + 2 = 4 stays within the tolerance of 4 and keeps
    /// the bonus, while 2 + 3 = 5 withholds it.
    /// </summary>
    [Theory]
    [InlineData(2, 2, false)]
    [InlineData(2, 3, true)]
    public void Puntualidad_SeRetieneSiLosRetardosSumadosPasanLaTolerancia(int retA, int retB, bool retenido)
    {
        var a = Parte(1, [], new[] { new CierresCombinados.Pago("E1", 'P', 11, 40m) }, retA);
        var b = Parte(2, [], [], retB);
        var r = CierresCombinados.Combinar(a, new[] { b }, Reglas);
        Assert.Equal(retenido, !r.Pagos.Any(p => p.Numero == 11));
    }

    [Fact]
    public void SinHermanos_NoHayCombinacionNiAvisos()
    {
        // With no siblings nothing is merged, no warnings appear, and the 'D' deduction passes
        // through unchanged.
        var a = Parte(1, [], new[] { new CierresCombinados.Pago("E1", 'D', 5, 30m) });
        var r = CierresCombinados.Combinar(a, [], Reglas);
        Assert.Empty(r.Combinados);
        Assert.Empty(r.Avisos);
        Assert.Equal(30m, r.Pagos.Single().Importe);
    }
}
