/*
 * Holds dated employer contribution rate tables, each flagged as border zone or not, and picks a
 * rate in two steps. A caller first passes a date and a zone flag to Vigente to get the table in
 * force, then passes the worker's daily contribution base salary to that table's Tasa method. Each
 * table is a list of bands, and each band gives a lower salary bound and a rate. The tables are
 * static and are only read after the class is initialised.
 */
namespace QuareNo.Motor.Fiscal;

public static class CesantiaPatronal
{
    /// <summary>
    /// The non-border tables come first, then the border tables, each group by ascending start
    /// date. Vigente compares start dates instead of relying on this order. Every table here starts
    /// with a band at 0.00, so Tasa's default is the rate for the lowest bound.
    /// </summary>
    private static readonly Vigencia[] vigencias = new Vigencia[18]
    {
        new Vigencia(new DateOnly(2017, 1, 1), false, new Banda[1]
        {
            new Banda(0.00m, 0.030000m)
        }),
        new Vigencia(new DateOnly(2019, 1, 1), false, new Banda[6]
        {
            new Banda(0.00m, 0.030000m),
            new Banda(8.9410m, 0.030150m),
            new Banda(17.8820m, 0.030300m),
            new Banda(26.8230m, 0.030450m),
            new Banda(35.7640m, 0.030600m),
            new Banda(44.7060m, 0.030750m)
        }),
        new Vigencia(new DateOnly(2019, 2, 1), false, new Banda[7]
        {
            new Banda(0.00m, 0.030000m),
            new Banda(8.9410m, 0.030120m),
            new Banda(17.9300m, 0.030150m),
            new Banda(35.7640m, 0.030300m),
            new Banda(53.6470m, 0.030450m),
            new Banda(71.5290m, 0.030600m),
            new Banda(89.4100m, 0.030750m)
        }),
        new Vigencia(new DateOnly(2020, 1, 1), false, new Banda[6]
        {
            new Banda(0.00m, 0.030000m),
            new Banda(8.8200m, 0.030080m),
            new Banda(35.7640m, 0.030120m),
            new Banda(53.6470m, 0.030160m),
            new Banda(71.5290m, 0.030200m),
            new Banda(89.4100m, 0.030240m)
        }),
        new Vigencia(new DateOnly(2020, 2, 1), false, new Banda[6]
        {
            new Banda(0.00m, 0.030000m),
            new Banda(8.8200m, 0.030080m),
            new Banda(17.7500m, 0.030120m),
            new Banda(26.6300m, 0.030160m),
            new Banda(35.5100m, 0.030200m),
            new Banda(53.2600m, 0.030240m)
        }),
        new Vigencia(new DateOnly(2021, 1, 1), false, new Banda[5]
        {
            new Banda(0.00m, 0.030000m),
            new Banda(8.8020m, 0.030080m),
            new Banda(26.6300m, 0.030120m),
            new Banda(35.5100m, 0.030160m),
            new Banda(53.2600m, 0.030200m)
        }),
        new Vigencia(new DateOnly(2021, 2, 1), false, new Banda[6]
        {
            new Banda(0.00m, 0.030000m),
            new Banda(8.8020m, 0.030040m),
            new Banda(13.2030m, 0.030080m),
            new Banda(26.4090m, 0.030120m),
            new Banda(39.6130m, 0.030160m),
            new Banda(52.8180m, 0.030200m)
        }),
        new Vigencia(new DateOnly(2023, 1, 1), false, new Banda[5]
        {
            new Banda(0.00m, 0.030000m),
            new Banda(8.8020m, 0.030040m),
            new Banda(26.4090m, 0.030160m),
            new Banda(39.6130m, 0.030200m),
            new Banda(52.8180m, 0.030240m)
        }),
        new Vigencia(new DateOnly(2023, 2, 1), false, new Banda[5]
        {
            new Banda(0.00m, 0.030000m),
            new Banda(8.8020m, 0.030040m),
            new Banda(17.6040m, 0.030160m),
            new Banda(26.4060m, 0.030200m),
            new Banda(44.0100m, 0.030240m)
        }),
        new Vigencia(new DateOnly(2017, 1, 1), true, new Banda[1]
        {
            new Banda(0.00m, 0.030000m)
        }),
        new Vigencia(new DateOnly(2019, 1, 1), true, new Banda[4]
        {
            new Banda(0.00m, 0.030000m),
            new Banda(8.9410m, 0.030450m),
            new Banda(35.7640m, 0.030600m),
            new Banda(44.7060m, 0.030750m)
        }),
        new Vigencia(new DateOnly(2019, 2, 1), true, new Banda[4]
        {
            new Banda(0.00m, 0.030000m),
            new Banda(8.9410m, 0.030450m),
            new Banda(71.5290m, 0.030600m),
            new Banda(89.4100m, 0.030750m)
        }),
        new Vigencia(new DateOnly(2020, 1, 1), true, new Banda[3]
        {
            new Banda(0.00m, 0.030000m),
            new Banda(8.8200m, 0.030200m),
            new Banda(89.4100m, 0.030240m)
        }),
        new Vigencia(new DateOnly(2020, 2, 1), true, new Banda[3]
        {
            new Banda(0.00m, 0.030000m),
            new Banda(8.8200m, 0.030200m),
            new Banda(53.2600m, 0.030240m)
        }),
        new Vigencia(new DateOnly(2021, 1, 1), true, new Banda[3]
        {
            new Banda(0.00m, 0.030000m),
            new Banda(8.8020m, 0.030160m),
            new Banda(53.2600m, 0.030200m)
        }),
        new Vigencia(new DateOnly(2021, 2, 1), true, new Banda[3]
        {
            new Banda(0.00m, 0.030000m),
            new Banda(8.8020m, 0.030160m),
            new Banda(52.8180m, 0.030200m)
        }),
        new Vigencia(new DateOnly(2023, 1, 1), true, new Banda[3]
        {
            new Banda(0.00m, 0.030000m),
            new Banda(8.8020m, 0.030200m),
            new Banda(52.8180m, 0.030240m)
        }),
        new Vigencia(new DateOnly(2023, 2, 1), true, new Banda[3]
        {
            new Banda(0.00m, 0.030000m),
            new Banda(8.8020m, 0.030200m),
            new Banda(44.0100m, 0.030240m)
        })
    };

    /// <summary>
    /// Returns null when the date is earlier than every table for the requested zone. The caller
    /// must handle that before calling Tasa.
    /// </summary>
    public static Vigencia? Vigente(DateOnly fecha, bool zonaFrontera)
    {
        Vigencia? vigente = null;
        for (int i = 0; i < vigencias.Length; i++)
        {
            Vigencia candidata = vigencias[i];
            // The start date counts as in force. A date equal to Desde passes this filter, because
            // only a strictly later start is skipped.
            if (candidata.Frontera != zonaFrontera
                || candidata.Desde > fecha)
            {
                continue;
            }

            // Keeps the latest start date seen, so the result does not depend on array order. If
            // two tables for the same zone shared a start date, the strict comparison would keep
            // the first one in the array.
            if (vigente == null || candidata.Desde > vigente.Desde)
            {
                vigente = candidata;
            }
        }

        return vigente;
    }

    /// <summary>
    /// One rate band, whose rate applies from SbcDesde upward until the next band's bound. The
    /// explicit fields and init accessors act like a positional record's generated members.
    /// </summary>
    public sealed record Banda
    {
        private readonly decimal sbcDesde;
        private readonly decimal tasa;

        public Banda(decimal SbcDesde, decimal Tasa)
        {
            sbcDesde = SbcDesde;
            tasa = Tasa;
        }

        public decimal SbcDesde
        {
            get => sbcDesde;
            init => sbcDesde = value;
        }

        public decimal Tasa
        {
            get => tasa;
            init => tasa = value;
        }

        public void Deconstruct(out decimal SbcDesde, out decimal Tasa)
        {
            SbcDesde = this.SbcDesde;
            Tasa = this.Tasa;
        }
    }

    /// <summary>
    /// One rate table, starting on Desde, for one zone. Record equality compares Bandas with the
    /// array's default equality, which is by reference, so two tables with equal contents but
    /// separate arrays are not equal.
    /// </summary>
    public sealed record Vigencia
    {
        private readonly DateOnly desde;
        private readonly bool frontera;
        private readonly Banda[] bandas;

        public Vigencia(DateOnly Desde, bool Frontera, Banda[] Bandas)
        {
            desde = Desde;
            frontera = Frontera;
            bandas = Bandas;
        }

        public DateOnly Desde
        {
            get => desde;
            init => desde = value;
        }

        public bool Frontera
        {
            get => frontera;
            init => frontera = value;
        }

        public Banda[] Bandas
        {
            get => bandas;
            init => bandas = value;
        }

        /// <summary>
        /// Takes the rate of the last band whose lower bound is not above the salary. This depends
        /// on Bandas being sorted by ascending SbcDesde. An empty array throws at Bandas[0].
        /// </summary>
        public decimal Tasa(decimal sbcDiario)
        {
            // The first band's rate is the fallback for a salary below the first bound, such as a
            // negative value.
            decimal resultado = Bandas[0].Tasa;
            for (int i = 0; i < Bandas.Length; i++)
            {
                Banda banda = Bandas[i];
                // Bounds are inclusive, and the walk stops at the first band above the salary.
                // With the last border table (bands 0, 8.8020 and 44.0100), a salary of 30 passes
                // 0 and 8.8020, then stops at 44.0100, giving 0.030200. A salary of exactly
                // 44.0100 is not less than that bound, so it gets 0.030240.
                if (sbcDiario < banda.SbcDesde)
                {
                    break;
                }

                resultado = banda.Tasa;
            }

            return resultado;
        }

        /// <summary>
        /// Allows positional deconstruction such as var (desde, frontera, bandas) = tabla. The
        /// array returned is the same one the table holds.
        /// </summary>
        public void Deconstruct(out DateOnly Desde, out bool Frontera, out Banda[] Bandas)
        {
            Desde = this.Desde;
            Frontera = this.Frontera;
            Bandas = this.Bandas;
        }
    }
}
