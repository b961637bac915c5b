/*
 * Converts overtime captured as "H.mm" (hours and minutes) to decimal hours and back, and prices a
 * period's overtime incidents. Calcular keeps the incidents with a positive ValorHmm and converts
 * each one with HmmADecimal. It then sorts the hours into three buckets by Tipo: single rate,
 * triple rate, and double rate for everything else. Only the double-rate hours are also tallied
 * per date. That per-date tally limits the eligible amount, which in turn sets the exempt and
 * taxed parts. The summed hours go back through DecimalAHmm for the result, and every amount is
 * rounded to two decimals with halves rounded away from zero.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace QuareNo.Motor.Fiscal
{
    /// <summary>
    /// Resultado de un calculo de horas extra por periodo.
    /// </summary>
    public readonly record struct ResultadoHorasExtra(
        decimal Total,        // importe total de horas extra
        decimal Gravado,      // Total - Exento
        decimal Exento,
        decimal NoElegible,   // Total - Elegible
        decimal Elegible,     // dobles dentro del tope diario, sin exceder el Total
        decimal Horas,        // horas decimales capturadas
        decimal ValorHmm      // Horas en formato H.mm
    );

    /// <summary>
    /// Calculadora de horas extra.
    ///
    /// El responsable de nomina ingresa el valor en horas y minutos
    /// (ej. 3.25 = 3 horas 25 minutos); internamente el calculo se hace en
    /// horas decimales con la conversion H + mm/60.
    /// </summary>
    public static class HorasExtraCalculator
    {
        /// <summary>
        /// Convierte la captura "H.mm" a horas decimales.
        /// Ej. HmmADecimal(3.30m) == 3.5m (3 horas + 30 minutos).
        /// </summary>
        public static decimal HmmADecimal(decimal hmm)
        {
            decimal horas    = decimal.Truncate(hmm);
            // The fractional part is read as minutes. For example, 3.30 gives 3 + 30/60 = 3.5.
            // Minute values above 59 are not rejected, so 3.75 gives 4.25.
            return horas + (hmm - horas) * 100m / 60m;
        }

        /// <summary>
        /// Conversion inversa: dada la cantidad en horas decimales
        /// (ej. 3.5h = 3h30m), regresa la captura "H.mm" equivalente.
        /// Los minutos se redondean; 60 minutos pasan a la hora siguiente.
        /// </summary>
        public static decimal DecimalAHmm(decimal horas)
        {
            decimal entero = decimal.Truncate(horas);
            // For example, 3.5 gives 30 minutes and returns 3.30. 2.999 gives 59.94 minutes, which
            // rounds to 60, so the next line carries it over and 3.00 is returned.
            decimal minutos = Math.Round((horas - entero) * 60m, 0, MidpointRounding.AwayFromZero);
            if (minutos >= 60m) { entero += 1m; minutos -= 60m; }
            return entero + minutos / 100m;
        }

        /// <summary>
        /// incidencias: lista de incidencias capturadas; solo cuentan las de
        /// ValorHmm &gt; 0 (en formato "H.mm", se convierten via HmmADecimal).
        /// sueldoDiario: salario diario.
        /// horasTurno  : horas del turno (default 8).
        /// salarioMinimo, umaDiaria: para obtener el gravado/exento.
        /// semanasPeriodo: semanas del periodo (minimo 1).
        /// </summary>
        public static ResultadoHorasExtra Calcular(
            IEnumerable<IncidenciaHoraExtra> incidencias,
            decimal sueldoDiario,
            decimal horasTurno,
            decimal salarioMinimo,
            decimal umaDiaria,
            decimal semanasPeriodo = 1m)
        {
            // A null sequence is treated as empty. Zero or negative captures are dropped.
            var capturas = (incidencias ?? Enumerable.Empty<IncidenciaHoraExtra>())
                .Where(i => i.ValorHmm > 0m)
                .ToList();

            // With no captures or a non-positive daily salary, the result is default, with every
            // field zero.
            if (capturas.Count == 0 || sueldoDiario <= 0m)
                return default;

            // A non-positive shift length falls back to 8 hours, which keeps the next division
            // from failing.
            if (horasTurno <= 0m) horasTurno = 8m;

            decimal valorHorario = sueldoDiario / horasTurno;

            decimal hs = 0m, hed = 0m, ht = 0m;
            var porDia = new SortedDictionary<DateTime, decimal>();

            foreach (var inc in capturas)
            {
                decimal X = HmmADecimal(inc.ValorHmm);
                // The type is matched after trimming and uppercasing. A null Tipo becomes empty
                // and lands in the double-rate bucket.
                string t = (inc.Tipo ?? "").Trim().ToUpperInvariant();
                bool esFestTrab = t == "FEST TRAB";
                bool esDomTrab = t == "DOM TRAB";

                if (esFestTrab)
                {
                    hs += X;
                }
                else if (esDomTrab)
                {
                    ht += X;
                }
                else
                {
                    hed += X;
                    // The time of day is dropped, so incidents on the same date add together.
                    // SortedDictionary keeps the dates in ascending order.
                    porDia[inc.Fecha.Date] = porDia.GetValueOrDefault(inc.Fecha.Date) + X;
                }
            }

            // Single, double and triple rates apply to hs, hed and ht. For example, with
            // valorHorario 50, hs 2, hed 4 and ht 1, the total is (2 + 8 + 3) × 50 = 650.
            decimal total = Redondear2((hs + hed * 2m + ht * 3m) * valorHorario);

            // Only the earliest three dates count, each capped at 3 hours, so at most 9 hours. For
            // example, dates with 4, 2, 1 and 5 hours give 3 + 2 + 1 = 6, and the fourth date is
            // ignored.
            var top = porDia
                .Take(3)
                .Sum(kv => Math.Min(kv.Value, 3m));
            // The eligible hours are priced at double rate and never exceed the total. With 6
            // hours and valorHorario 50, that is 600.
            decimal elegible = Math.Min(Redondear2(top * 2m * valorHorario), total);

            decimal noElegible = Redondear2(total - elegible);

            // At or below salarioMinimo, everything eligible is exempt. Above it, half of the
            // eligible amount is exempt, capped at 5 UMA per week with at least one week. For
            // example, eligible 600 and UMA 100 give min(300, 500) = 300.
            decimal exento = sueldoDiario <= salarioMinimo
                ? elegible
                : Math.Min(Redondear2(elegible / 2m), Redondear2(5m * umaDiaria * Math.Max(1m, semanasPeriodo)));

            decimal gravado = Redondear2(total - exento);
            // The hours are added unweighted, whatever their rate.
            decimal horas = hs + hed + ht;

            return new ResultadoHorasExtra(
                Total:      total,
                Gravado:    gravado,
                Exento:     exento,
                NoElegible: noElegible,
                Elegible:   elegible,
                Horas:      horas,
                ValorHmm:   DecimalAHmm(horas)
            );
        }

        private static decimal Redondear2(decimal v) =>
            Math.Round(v, 2, MidpointRounding.AwayFromZero);
    }
}
