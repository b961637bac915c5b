/*
 * Reconciles an IMSS emission, the monthly EMA and the bimonthly EBA when present, against
 * downloaded SUA data for one month. Comparar sets up the result and calls Cruzar once for each
 * section that has rows. Cruzar sorts workers into emission-only, SUA-only and shared. For shared
 * workers it checks days and salary, then the pension flag (EMA) or the Infonavit credit (EBA).
 * Days come from Dias, which rebuilds coverage periods with Vigencias from AL, RE and BA
 * movements; salary comes from SalarioVigente at a cut-off taken from those same periods. Every
 * lookup matches the NSS by exact ordinal comparison.
 */
using System.Globalization;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// Cruza la emisión EMA/EBA del IMSS contra el SUA descargado: días, salario, pensionado e Infonavit por trabajador.
/// </summary>
public static class SuaVsEmision
{
    // Tipos de movimiento que abren una vigencia.
    private static readonly HashSet<string> _TiposAlta = new() { "AL", "RE" };
    // Tipos de movimiento que traen salario.
    private static readonly HashSet<string> _TiposMovimiento = new() { "AL", "RE", "UM", "BA" };

    /// <summary>
    /// A coverage period whose start is inclusive; a null Hasta means it is still open, and callers
    /// treat it as running to the end of the range being checked.
    /// </summary>
    public sealed class Vigencia
    {
        public DateTime Desde;
        public DateTime? Hasta;
    }

    /// <summary>Todas las vigencias del trabajador reconstruidas a partir de sus movimientos de alta y baja.</summary>
    public static List<Vigencia> Vigencias(SuaDatos sua, string nss)
    {
        // Only the worker's opening movements and BA movements count. When they share the same
        // Fecha, BA sorts first, so a leave and a re-hire at the same moment close the old period
        // before opening the new one.
        var movs = sua.Movimientos.Where(m =>
                string.Equals(m.Nss, nss, StringComparison.Ordinal) && (_TiposAlta.Contains(m.TipoSua) || m.TipoSua == "BA"))
            .OrderBy(m => m.Fecha).ThenBy(m => m.TipoSua == "BA" ? 0 : 1)
            .ToList();

        var vigencias = new List<Vigencia>();
        Vigencia? abierta = null;
        foreach (var m in movs)
        {
            if (_TiposAlta.Contains(m.TipoSua))
            {
                // An opening while a period is already open is ignored, so AL followed by RE keeps
                // the earlier start. A BA with nothing open is dropped. Example: AL on the 3rd, RE
                // on the 10th and BA on the 20th give one period from the 3rd to the 20th.
                if (abierta == null) { abierta = new Vigencia { Desde = m.Fecha.Date }; vigencias.Add(abierta); }
            }
            else if (abierta != null)
            {
                abierta.Hasta = m.Fecha.Date;
                abierta = null;
            }
        }

        // Si no hubo movimientos, se toman las fechas de alta/baja del asegurado.
        var asg = sua.Asegurados.FirstOrDefault(x => string.Equals(x.Nss, nss, StringComparison.Ordinal));
        // The insured's own dates are used only when no movement produced a period and a hire date
        // exists. Otherwise the list stays empty, and the worker counts zero days everywhere.
        if (vigencias.Count == 0 && asg is { FechaAlta: not null })
            vigencias.Add(new Vigencia { Desde = asg.FechaAlta.Value.Date, Hasta = asg.FechaBaja?.Date });

        // Cierra la última vigencia abierta con la baja del asegurado si falta.
        if (asg is { FechaBaja: not null } && vigencias.Count > 0 && vigencias[^1].Hasta is null
            && vigencias[^1].Desde <= asg.FechaBaja.Value)
            vigencias[^1].Hasta = asg.FechaBaja.Value.Date;

        // Periods come out in date order, and only the last one can still be open.
        return vigencias;
    }

    /// <summary>Días de traslape entre los rangos [a1, a2] y [b1, b2], inclusivos.</summary>
    private static int Dias(DateTime a1, DateTime a2, DateTime b1, DateTime b2)
    {
        // Takes the later start and the earlier end and counts both ends. Equal dates give 1 day,
        // and ranges that don't overlap give 0.
        var desde = a1 > b1 ? a1 : b1;
        var hasta = a2 < b2 ? a2 : b2;
        return hasta < desde ? 0 : (int)(hasta - desde).TotalDays + 1;
    }

    /// <summary>
    /// Días del trabajador según el SUA dentro del rango.
    /// Devuelve los días pagables, los días de vigencia en el rango y los días de los movimientos BA y AL
    /// (estos últimos topados a 7 por mes en la EMA).
    /// </summary>
    public static (int payable, int totalSua, int totalBa, int totalAl) Dias(SuaDatos sua, string nss, DateTime ini, DateTime fin, bool esEma)
    {
        // Payable days are the coverage days in range minus BA days, and in EMA also minus the
        // capped AL days, never below zero.
        var vigencias = Vigencias(sua, nss);
        // An open period is stretched to fin before it is clipped to [ini, fin].
        int totalSua = vigencias.Sum(v => Dias(v.Desde, v.Hasta ?? fin, ini, fin));

        int totalAl = 0, totalBa = 0;
        // Each BA or AL movement with positive Dias spans from its date to Dias − 1 days later.
        // Only the part inside a coverage period clipped to the range is counted. Example: a BA on
        // 28 Feb with Dias 5 spans 28 Feb to 4 Mar; checked for February against a period ending
        // 28 Feb, it adds 1 day.
        foreach (var m in sua.Movimientos.Where(m =>
            string.Equals(m.Nss, nss, StringComparison.Ordinal) && (m.TipoSua == "BA" || m.TipoSua == "AL") && m.Dias > 0))
        {
            var hasta = m.Fecha.Date.AddDays(m.Dias - 1);
            int dias = vigencias.Sum(v => Dias(m.Fecha.Date, hasta,
                v.Desde > ini ? v.Desde : ini,
                (v.Hasta ?? fin) < fin ? (v.Hasta ?? fin) : fin));
            if (string.Equals(m.TipoSua, "BA", StringComparison.Ordinal)) totalBa += dias;
            else totalAl += dias;
        }

        // The cap is 7 for each calendar month the range touches. A one-month EMA range allows 7,
        // so 10 AL days become 7.
        if (esEma)
            totalAl = Math.Min(totalAl, 7 * ((fin.Year - ini.Year) * 12 + fin.Month - ini.Month + 1));

        // Example: 31 coverage days, 3 BA days and 2 AL days give 26 in EMA. In EBA they give 28,
        // because AL days are reported there but not subtracted.
        int payable = Math.Max(0, totalSua - totalBa - (esEma ? totalAl : 0));
        return (payable, totalSua, totalBa, totalAl);
    }

    /// <summary>El SBC vigente del trabajador al corte dado, considerando también movimientos de modificación de salario (UM).</summary>
    public static decimal SalarioVigente(SuaDatos sua, string nss, DateTime corte)
    {
        // Among AL, RE, UM and BA movements dated on or before the cut-off day, the latest one
        // with a positive salary wins. The sort is stable, so when dates tie, the later one in the
        // source list prevails.
        var ult = sua.Movimientos
            .Where(x => string.Equals(x.Nss, nss, StringComparison.Ordinal) && _TiposMovimiento.Contains(x.TipoSua) && x.Fecha.Date <= corte.Date)
            .OrderBy(x => x.Fecha)
            .LastOrDefault(x => x.Salario > 0m);
        // Si no hubo movimiento de salario, el SBC del asegurado.
        if (ult == null)
            return sua.Asegurados.FirstOrDefault(a => string.Equals(a.Nss, nss, StringComparison.Ordinal))?.Sbc ?? 0m;
        return ult.Salario;
    }

    // ====================================================================
    //  Helpers de catálogo
    // ====================================================================

    /// <summary>Solo los dígitos, sin ceros a la izquierda.</summary>
    private static string Trim10(string s) => new string((s ?? "").Where(char.IsDigit).ToArray()).TrimStart('0');

    /// <summary>Traduce la clave de tipo de descuento de la emisión a la del SUA; si no la reconoce, la regresa como llegó.</summary>
    public static string TipoDescuentoSua(string? emision) => (emision ?? "").Trim().ToUpperInvariant() switch
    {
        "V" or "FD" or "10"   => "F",
        "P" or "PD" or "11"   => "%",
        "$" or "CS" or "25"   => "CV",
        var other             => other
    };

    /// <summary>
    /// Currency signs, commas and spaces are stripped before parsing with the current culture. Null
    /// or unparsable text yields 0, so a missing amount reads the same as zero.
    /// </summary>
    private static double ParseImporte(string? s)
    {
        var limpio = (s ?? "").Replace("$", "").Replace(",", "").Replace(" ", "").Trim();
        return double.TryParse(limpio, NumberStyles.Number, CultureInfo.CurrentCulture, out var v) ? v : 0;
    }

    /// <summary>
    /// True only when the latest AL or RE on or before the cut-off is an RE. It is false when there
    /// is no such movement or when an AL is the latest.
    /// </summary>
    private static bool CreditoVigente(SuaDatos sua, string nss, DateTime corte)
    {
        var ult = sua.Movimientos
            .Where(m => string.Equals(m.Nss, nss, StringComparison.Ordinal) && _TiposAlta.Contains(m.TipoSua) && m.Fecha.Date <= corte.Date)
            .OrderBy(m => m.Fecha).LastOrDefault();
        return string.Equals(ult?.TipoSua, "RE", StringComparison.Ordinal);
    }

    /// <summary>Cruza la emisión EMA/EBA del mes contra el SUA.</summary>
    public static ValidacionSuaResultado Comparar(SuaDatos sua, EmisionImss em, int anio, int mes)
    {
        var res = new ValidacionSuaResultado
        {
            Ok = true,
            Periodo = $"{mes:00}/{anio}",
            Registro = sua.RegistroPatronal,
            ArchivoEmision = em.Archivo
        };
        // Records which SUA file was compared, with the employer name and the file's modification
        // timestamp.
        res.ArchivosSua.Add($"SUA {sua.NombrePatron} — {sua.ArchivoModificado:dd/MM/yyyy HH:mm} h");

        // The range runs from the 1st to the month's last day, so mes 4 gives 1 to 30 April.
        var ini = new DateTime(anio, mes, 1);
        var fin = ini.AddMonths(1).AddDays(-1);

        // Each section is built only when the emission carries rows for it.
        if (em.Ema.Count > 0) res.Secciones.Add(Cruzar(sua, "EMA", $"Emisión mensual IMSS ({mes:00}/{anio})", em, ini, fin, esEma: true));
        if (em.Eba.Count > 0)
        {
            var eFin = fin;
            // An even month closes a two-month span that began the month before, so mes 4 gives 1
            // March to 30 April. An odd month covers only itself.
            var eIni = mes % 2 == 0 ? ini.AddMonths(-1) : ini;
            res.Secciones.Add(Cruzar(sua, "EBA", $"Emisión bimestral IMSS ({eIni:dd/MM}-{eFin:dd/MM}/{anio})", em, eIni, eFin, esEma: false));
        }

        // The result is flagged when any section has a difference or a worker found in only one
        // source.
        res.HayDiferencias = res.Secciones.Any(s => s.Difs.Count > 0 || s.SoloEmision.Count > 0 || s.SoloSua.Count > 0);
        return res;
    }

    private static SeccionDto Cruzar(SuaDatos sua, string tipo, string titulo, EmisionImss e, DateTime ini, DateTime fin, bool esEma)
    {
        var sec = new SeccionDto { Tipo = tipo, Titulo = titulo, Archivo = e.Archivo };
        // Reads from the EMA or the EBA dictionary depending on the section. Its keys are the NSS
        // list on the emission side.
        var emNss = esEma ? e.Ema.Keys.ToList() : e.Eba.Keys.ToList();
        sec.TotalEmision = esEma ? e.Ema.Values.Sum(x => x.Total) : e.Eba.Values.Sum(x => x.Total);

        // Trabajadores con vigencia en el SUA durante el rango.
        var suaVig = sua.Asegurados.Select(a => a.Nss).Distinct().Where(n => Dias(sua, n, ini, fin, esEma).totalSua > 0).ToList();

        // Builds the SUA name as paternal surname, maternal surname and given name, collapsing
        // doubled spaces in one pass. Falls back to alterno when the NSS is not among the insured.
        string NombreSua(string nss, string alterno)
        {
            var a = sua.Asegurados.FirstOrDefault(x => string.Equals(x.Nss, nss, StringComparison.Ordinal));
            return a == null ? alterno : $"{a.ApellidoPaterno} {a.ApellidoMaterno} {a.Nombre}".Replace("  ", " ").Trim();
        }

        // Emission workers with no SUA coverage days in the range are listed with the emission's
        // own days and total.
        foreach (var nss in emNss.Where(n => !suaVig.Contains(n)))
        {
            double d = esEma ? e.Ema[nss].Dias : e.Eba[nss].Dias, t = esEma ? e.Ema[nss].Total : e.Eba[nss].Total;
            sec.SoloEmision.Add(new TrabajadorSueltoDto { Nss = nss, Nombre = NombreSua(nss, esEma ? e.Ema[nss].Nombre : e.Eba[nss].Nombre), Dias = d, Total = t });
        }
        // Workers with SUA coverage who are missing from the emission get their payable days and a
        // zero total. Their payable count may be 0 even though coverage days were positive.
        foreach (var nss in suaVig.Where(n => !emNss.Contains(n)))
        {
            var rSua = Dias(sua, nss, ini, fin, esEma);
            sec.SoloSua.Add(new TrabajadorSueltoDto { Nss = nss, Nombre = NombreSua(nss, ""), Dias = rSua.payable, Total = 0 });
        }

        foreach (var nss in emNss.Where(suaVig.Contains))
        {
            var difs = new List<DiferenciaDto>();
            var nombre = NombreSua(nss, esEma ? e.Ema[nss].Nombre : e.Eba[nss].Nombre);

            // --- 1. Días emitidos vs días del SUA ---
            double diasEmi = esEma ? e.Ema[nss].Dias : e.Eba[nss].Dias;
            double sdi = esEma ? e.Ema[nss].Sdi : e.Eba[nss].Sdi;
            var rd = Dias(sua, nss, ini, fin, esEma);
            // A gap of half a day or more is reported, so fractional emitted days less than 0.5
            // off the SUA count pass.
            if (Math.Abs(rd.payable - diasEmi) >= 0.5)
            {
                difs.Add(new DiferenciaDto
                {
                    Nss = nss, Nombre = nombre, Campo = "Días", Emision = diasEmi, Sua = rd.payable,
                    Delta = rd.payable - diasEmi, Nivel = "R",
                    Diagnostico = $"{rd.totalSua} días SUA en el periodo"
                        + (rd.totalBa > 0 ? $" · {rd.totalBa} con baja en el archivo" : "")
                        + (rd.totalAl > 0 && esEma ? $" · {rd.totalAl} con alta en el archivo" : "")
                        + (rd.payable > diasEmi ? " — el SUA reconoce más días que la emisión." : " — la emisión trae más días que el SUA.")
                });
            }

            // --- 2. Salario (SDI / SBC) al corte del periodo ---
            var corte = Vigencias(sua, nss).Where(v => v.Desde <= fin)
                .Select(v => (v.Hasta ?? fin) < fin ? (v.Hasta ?? fin) : fin)
                .DefaultIfEmpty(fin).Max();
            // The cut-off is the latest period end, clipped to fin, among periods starting by fin;
            // with none, it is fin itself. Example: a period ending on the 12th gives the salary
            // as of the 12th.
            var salario = SalarioVigente(sua, nss, corte);
            // The SUA salary must match the emission's Sdi to within one cent.
            if (Math.Abs((double)salario - sdi) > 0.01)
            {
                difs.Add(new DiferenciaDto
                {
                    Nss = nss, Nombre = nombre, Campo = "Salario", Emision = sdi, Sua = (double)salario, Delta = (double)salario - sdi, Nivel = "R",
                    Diagnostico = (double)salario > sdi ? "El SUA está mayor (toda diferencia aquí es obligatoria corregir)." : "El SUA está menor — consecuencias de capital (mientras se observe, IMSS marca tasa 0%) — regularización discrecional y diferida."
                });
            }

            // --- 3. Pensionado ---
            if (esEma)
            {
                // The SUA marks a pensioner only with Pension exactly "P". The emission side
                // counts as a pensioner when Iv is zero while Total is positive.
                var esPensionadoSua = string.Equals(sua.Asegurados.FirstOrDefault(a => string.Equals(a.Nss, nss, StringComparison.Ordinal))?.Pension, "P", StringComparison.Ordinal);
                var pensionadoEmision = e.Ema[nss].Iv == 0 && e.Ema[nss].Total > 0;
                // Any disagreement is reported. Sua is 0 for a SUA pensioner and 1 otherwise, set
                // beside the emission's Iv.
                if (pensionadoEmision != esPensionadoSua)
                {
                    difs.Add(new DiferenciaDto
                    {
                        Nss = nss, Nombre = nombre, Campo = "PensionadoEmaax", Emision = e.Ema[nss].Iv, Sua = esPensionadoSua ? 0 : 1,
                        Delta = 0, Nivel = "R",
                        Diagnostico = pensionadoEmision ? "EMAAX! sale como pensionado en la emisión (con subsidio IMSS — desarrollo en muy corto plazo en la DLL)." : "El SUA marca 'P' pero no sale EMAAX! — verificar con el patrón antes de contradecir a la emisión."
                    });
                }
            }
            else
            {
                var eba = e.Eba[nss];
                var asg = sua.Asegurados.FirstOrDefault(a => string.Equals(a.Nss, nss, StringComparison.Ordinal));
                // Credit numbers keep only their digits, with leading zeros removed, so formatting
                // alone never makes them differ.
                var idInfEma = Trim10(eba.Credito);
                var idInfSua = Trim10(asg?.CreditoInfonavit ?? "");
                // The SUA credit counts as active only when a number exists and CreditoVigente
                // holds at the range end.
                bool infonavitActivoSua = idInfSua.Length > 0 && CreditoVigente(sua, nss, fin);
                // Taken when the emission has a credit and the SUA has none or has it inactive.
                // Because an inactive SUA credit always lands here, the number, type and value
                // checks below run only when the SUA credit is active.
                if (idInfEma.Length > 0 && (idInfSua.Length == 0 || !infonavitActivoSua))
                {
                    difs.Add(new DiferenciaDto
                    {
                        Nss = nss, Nombre = nombre, Campo = "Infonavit", Emision = ParseImporte(eba.ValorDesc), Sua = 0,
                        Delta = -ParseImporte(eba.ValorDesc), Nivel = "R",
                        Diagnostico = infonavitActivoSua
                            ? $"EBA4C/EXAMMM trae crédito Infonavit ({eba.Credito}) y el SUA lo tiene vigente — verificar antes de contradecir a la emisión."
                            : $"EBA4C/EXAMMM trae crédito Infonavit ({eba.Credito}, {eba.TipoDesc} {eba.ValorDesc}) pero el SUA no — verificar antes de contradecir a la emisión."
                    });
                }
                else if (idInfEma.Length == 0 && idInfSua.Length > 0 && !infonavitActivoSua && (eba.Amortizacion == 0))
                {
                    // Taken when only the SUA has a credit, it is inactive, and the emission shows
                    // no amortization. It is reported at level O rather than R.
                    difs.Add(new DiferenciaDto
                    {
                        Nss = nss, Nombre = nombre, Campo = "Infonavit", Emision = 0, Sua = (double)(asg?.ValorDescuento ?? 0m),
                        Delta = (double)(asg?.ValorDescuento ?? 0m), Nivel = "O",
                        Diagnostico = $"Marca Infonavit en EXC con crédito {asg?.CreditoInfonavit} en el archivo — resto-01 : la DLL no manejó 'XA' sin amortización esa quincena (bug DLL; un impago de crédito daría vueltas en la misma rueda). PEND 13.2."
                    });
                }
                else if (idInfEma.Length > 0 && idInfSua.Length > 0)
                {
                    // Both sides have a credit and the SUA one is active. The trimmed credit
                    // numbers are compared first.
                    if (!string.Equals(idInfEma, idInfSua, StringComparison.Ordinal))
                        difs.Add(new DiferenciaDto
                        {
                            Nss = nss, Nombre = nombre, Campo = "CreditoInfonavit", Emision = 0, Sua = 0,
                            Delta = 0, Nivel = "R",
                            Diagnostico = $"Archivo '{eba.Credito}' · SUA '{asg?.CreditoInfonavit}' — la DLL generó un crédito distinto al descargado."
                        });
                    // The emission type, passed through Emision.TipoDescuentoSua, is compared with
                    // the trimmed SUA type. The amount is checked, with a 0.001 tolerance, only
                    // when the types agree.
                    if (string.Equals(TipoDescuentoSua(eba.TipoDesc), (asg?.TipoDescuento ?? "").Trim(), StringComparison.Ordinal) is false)
                        difs.Add(new DiferenciaDto
                        {
                            Nss = nss, Nombre = nombre, Campo = "TipoDescuento", Emision = 0, Sua = 0,
                            Delta = 0, Nivel = "R",
                            Diagnostico = $"Archivo '{eba.TipoDesc}' · SUA '{asg?.TipoDescuento}' — la DLL usó un tipo distinto; verificar que sea intencional."
                        });
                    else if (Math.Abs(ParseImporte(eba.ValorDesc) - (double)(asg?.ValorDescuento ?? 0m)) > 0.001)
                        difs.Add(new DiferenciaDto
                        {
                            Nss = nss, Nombre = nombre, Campo = "ValorDescuento", Emision = ParseImporte(eba.ValorDesc), Sua = (double)(asg?.ValorDescuento ?? 0m),
                            Delta = (double)(asg?.ValorDescuento ?? 0m) - ParseImporte(eba.ValorDesc), Nivel = "R",
                            Diagnostico = "Valor distinto — aunque el crédito y el tipo coinciden, convendría revisarlo (redondeo/actualización durante el bimestre)."
                        });
                }
            }

            // Each shared worker is counted once, either as clean or as having differences, and
            // all of its differences are appended to the section.
            if (difs.Count == 0) sec.TrabajadoresOk++;
            else { sec.ConDiferencias++; sec.Difs.AddRange(difs); }
        }

        return sec;
    }
}
