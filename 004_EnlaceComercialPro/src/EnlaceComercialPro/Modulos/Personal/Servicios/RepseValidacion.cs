/*
 * Cross-checks a client's worker roster for one period against SUA payroll data and the monthly
 * emission submissions, and returns one row per worker with blocks, warnings and a chosen SBC.
 * Evaluar walks the roster in name order and runs every check on each worker before setting the
 * row's state. The month keys "yyyy-MM" that Meses produces are the same keys Evaluar parses from
 * mesesPeriodo and looks up in emisiones. Inside each month, emission entries are keyed by the
 * ten-digit key from ClaveNss, while the SUA, previous-period and declared lookups use the full
 * 11-digit NSS.
 */
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>Un trabajador con su vigencia en el padrón vigente del cliente.</summary>
public sealed class RepsePersona
{
    /// <summary>
    /// Hasta null means the worker has no end of service; Evaluar then treats the end as the
    /// earlier of the period end and today.
    /// </summary>
    public int ExpedienteId { get; set; }
    public string Nombre { get; set; } = "";
    public string? Nss { get; set; }
    public string? Curp { get; set; }
    public decimal? SdiExpediente { get; set; }
    public string? Estatus { get; set; }
    public DateTime? FechaBaja { get; set; }
    public DateTime Desde { get; set; }
    public DateTime? Hasta { get; set; }
}

/// <summary>
/// One output row per roster worker; the three Sbc sources are kept side by side so the chosen Sbc
/// and any disagreement can be reported.
/// </summary>
public sealed class RepseFila
{
    public int ExpedienteId { get; set; }
    public string Nombre { get; set; } = "";
    public string Nss { get; set; } = "";
    public string Curp { get; set; } = "";
    public decimal? Sbc { get; set; } //       el SDI que Enlace deriva para el PTU
    public string OrigenSbc { get; set; } = "";  // de dónde vino, para el informe
    public decimal? SbcEmision { get; set; }     // Retención de PTU
    public decimal? SbcSua { get; set; }
    public decimal? SbcExpediente { get; set; }
    public DateTime InicioServicio { get; set; }
    public DateTime? FinEnPlanta { get; set; }
    public string Estado { get; set; } = "OK";
    public bool Nuevo { get; set; }
    public List<string> Emision { get; } = [];   // 2026-01=$6,000 ; 2026-02=SIN ENVÍO
    public List<string> Avisos { get; } = [];
    public List<string> Bloqueos { get; } = [];
}

/// <summary>
/// Aggregate result of Evaluar; the three counters derive from each row's Estado, so they always
/// add up to Filas.Count.
/// </summary>
public sealed class RepseResultado
{
    public List<RepseFila> Filas { get; } = [];
    public List<string> MesesConEmision { get; } = [];
    public List<string> MesesSinEmision { get; } = [];
    public bool SuaLeido { get; set; }
    public string? SuaModificado { get; set; }
    public List<string> Salen { get; } = []; // En el periodo anterior y ya no
    public List<string> FueraDeContrato { get; } = [];
    public List<string> DeclaradosNoEnLista { get; } = [];
    public int Ok => Filas.Count(f => f.Estado == "OK");
    public int Avisos => Filas.Count(f => f.Estado == "AVISOS");
    public int Bloqueos => Filas.Count(f => f.Estado == "BLOQUEOS");
}

public static class RepseValidacion
{
    /// <summary>Los dígitos del NSS menos su dígito de control.</summary>
    public static string ClaveNss(string? nss)
    {
        var n = SoloDigitos(nss);
        // Keeps only the first ten digits, e.g. "12345678901" gives "1234567890"; a shorter digit
        // string comes back whole.
        return n.Length >= 10 ? n[..10] : n;
    }

    public static string SoloDigitos(string? s) => Regex.Replace(s ?? "", @"\D", "");

    private static string Fecha(DateTime d) => d.ToString("dd/MM/yyyy");

    /// <summary>
    /// Requires exactly 18 positions: four letters with a vowel second, six digits, H or M, a code
    /// from the fixed two-letter list, three consonants, a letter or digit, and a final digit.
    /// </summary>
    private static readonly Regex RxCurp = new(
        @"^[A-Z][AEIOU][A-Z]{2}\d{6}[HM]" +
        @"(AS|BC|BS|CC|CS|CH|CL|CM|DF|DG|GT|GR|HG|JC|MC|MN|MS|NT|NL|OC|PL|QT|QR|SP|SL|SR|TC|TS|TL|VZ|YN|ZS|NE)" +
        @"[B-DF-HJ-NP-TV-Z]{3}[A-Z\d]\d$",
        RegexOptions.Compiled);

    // Diferencia de SBC que se tolera: hasta 5 centavos arriba o abajo
    private const decimal Tolerancia = 0.05m;

    /// <summary>
    /// Every worker gets a row, even when blocked; checks only add messages, and Estado is settled
    /// once at the end of the loop.
    /// </summary>
    public static RepseResultado Evaluar(
        IReadOnlyList<RepsePersona> lista,            // padrón + capital humano, en vigor en [desde, hasta]
        DateTime ini, DateTime fin,
        DateTime hoy,
        SuaDatos? sua,                                // null = no hubo SUA; no bloquea
        IReadOnlyDictionary<string, Dictionary<string, (double IMSS, double RPuA)>> emisiones,
            // mes -> clave NSS -> (retenido IMSS, RPuA)
        IReadOnlyList<string> mesesPeriodo,           // del 1° de ini al 1° de fin
        IReadOnlyDictionary<string, string>? anteriores = null,
        IReadOnlyDictionary<string, decimal?>? declarados = null)
    {
        // SuaModificado is null when no SUA was supplied.
        var r = new RepseResultado { SuaLeido = sua != null, SuaModificado = sua?.ArchivoModificado.ToString("yyyy-MM-dd") };

        // Splits the period's months by whether any emission was received for them; only months
        // with an emission are checked per worker.
        foreach (var m in mesesPeriodo)
            (emisiones.ContainsKey(m) ? r.MesesConEmision : r.MesesSinEmision).Add(m);

        // Caps the service end at today, so a period that has not ended yet is only checked up to
        // the current date.
        var topeHoy = fin < hoy ? fin : hoy;

        foreach (var p in lista.OrderBy(x => x.Nombre))
        {
            var nss = SoloDigitos(p.Nss);
            var curp = (p.Curp ?? "").Trim().ToUpperInvariant();
            var f = new RepseFila
            {
                ExpedienteId = p.ExpedienteId,
                Nombre = p.Nombre,
                Nss = nss,
                Curp = curp,
                SbcExpediente = p.SdiExpediente,
                InicioServicio = p.Desde < ini ? ini : p.Desde,
                FinEnPlanta = p.Hasta
            };

            // ── BLOQUEANTES de registro, emisión y cálculo ───────────────────
            if (nss.Length != 11) f.Bloqueos.Add(nss.Length == 0
                ? "no está en el expediente; el PTU no lo calcula y el aguinaldo no le favorece (ViaSUA 3.4)."
                : "el NSS no tiene 11 dígitos.");
            if (!RxCurp.IsMatch(curp)) f.Bloqueos.Add(curp.Length == 0
                ? "no está en el expediente; el PTU no lo calcula y el aguinaldo no le favorece (ViaSUA 3.3)."
                : "la CURP no tiene el formato RENAPO (18 posiciones, género H o M).");

            var desde = f.InicioServicio;
            var hasta = p.Hasta is { } h && h < topeHoy ? h : topeHoy; // sin BAJA = hoy
            if (sua != null && nss.Length == 11)
            {
                // A SUA validity range counts if it overlaps [desde, hasta] at all; an open-ended
                // range is treated as running to DateTime.MaxValue.
                var cubre = sua.Vigencias(nss).Any(v => v.Desde <= hasta && (v.Hasta ?? DateTime.MaxValue) >= desde);
                if (!sua.Asegurados.Any(a => a.Nss == nss))
                    f.Bloqueos.Add("no viene en el IMSS-02 del SUA; sin salario registrado no acredita antigüedad para el PTU (ViaSUA 3.3).");
                else if (!cubre)
                    f.Bloqueos.Add($"está en el asegurado IMSS-02 de un mes, pero no trae VARIACIONES DE SALARIO para el servicio {Fecha(desde)}–{Fecha(hasta)}; sin salario registrado de 2024 no acredita antigüedad para el PTU (ViaSUA 3.3).");
                else
                {
                    // The SDI is taken as of the service end date; zero or less leaves SbcSua
                    // null, so a later source can supply the SBC.
                    var sdi = sua.SdiVigente(nss, hasta);
                    if (sdi > 0) f.SbcSua = Math.Round(sdi, 2);
                }
            }

            // ── Emisión del cliente: ¿cubrió su tiempo de servicio? ──────────
            var clave = ClaveNss(nss);
            // meses counts emission months that overlap the service, ok counts those where this
            // worker appears.
            var meses = 0;
            var ok = 0;
            foreach (var m in r.MesesConEmision)
            {
                // Builds the first and last day of month m, e.g. "2024-02" gives 1 Feb and 29 Feb
                // 2024; m must be exactly "yyyy-MM".
                var (a, b) = (new DateTime(int.Parse(m[..4]), int.Parse(m[5..]), 1), new DateTime(int.Parse(m[..4]), int.Parse(m[5..]), 1).AddMonths(1).AddDays(-1));
                if (desde > b || hasta < a) continue;
                meses++;
                if (emisiones[m].TryGetValue(clave, out var em))
                {
                    ok++;
                    f.Emision.Add($"{m}=${em.IMSS:#,0}");
                    // Months run in period order, so the latest month with a positive RPuA sets
                    // SbcEmision.
                    if (em.RPuA > 0) f.SbcEmision = Math.Round((decimal)em.RPuA, 2);
                }
                else
                    f.Emision.Add($"{m}=SIN ENVÍO");
            }
            // No block and no warning when meses is zero, i.e. the service overlaps no month that
            // had an emission.
            if (meses > 0 && ok == 0) f.Bloqueos.Add("no aparece en la emisión de ninguno de los meses del periodo; sin Retención de PTU no puede calcularse (ViaSUA 3.1).");
            else if (ok < meses) f.Avisos.Add("el cliente no hizo la emisión de prima de todo el periodo para ese trabajador; hay que reconciliarlo antes de calcular (ViaSUA 4.2.1).");

            // ── El SBC que Enlace deriva: la emisión manda (ViaSUA 4.1–4.2) ──
            if (f.SbcEmision is > 0) { f.Sbc = f.SbcEmision; f.OrigenSbc = "Retención de PTU"; }
            else if (f.SbcSua is > 0) { f.Sbc = f.SbcSua; f.OrigenSbc = "SUA"; }
            else if (f.SbcExpediente is > 0) { f.Sbc = f.SbcExpediente; f.OrigenSbc = "expediente"; }
            else f.Bloqueos.Add("no se conoce su SBC; sin él no se le asigna participación individual en el PTU.");

            // Emission and SUA are compared first; the expediente value joins only when fewer than
            // two of them are positive, so at most two sources are compared.
            var fuentes = new[] { ("Retención de PTU", f.SbcEmision), ("SUA", f.SbcSua) }
                .Where(x => (x.Item2 ?? 0) > 0).ToList();
            if (fuentes.Count < 2 && (f.SbcExpediente ?? 0) > 0) fuentes.Add(("expediente", f.SbcExpediente));
            // Example: 500.00 against 500.04 differs by 0.04 and passes; 500.00 against 500.10
            // exceeds the tolerance and adds a warning.
            if (fuentes.Count > 1 && fuentes.Max(x => x.Item2!.Value) - fuentes.Min(x => x.Item2!.Value) > Tolerancia)
                f.Avisos.Add("el SBC difiere entre " + string.Join(" y ", fuentes.Select(x => $"{x.Item1} ${x.Item2:#,0.00}")) + $"; Enlace usa el de {f.OrigenSbc}.");

            // ── Avisos laborales ─────────────────────────────────────────────
            if (p.Hasta is { } egreso && egreso < fin && egreso < hoy)
                f.Avisos.Add(string.Equals(p.Estatus, "Baja", StringComparison.OrdinalIgnoreCase) && p.FechaBaja is { } baja
                    ? $"el expediente lo registra con BAJA {Fecha(baja)}; hay que completar el servicio, porque el cálculo toma a todos los trabajadores con horas en el ejercicio (ViaSUA 3.1)."
                    : $"su tiempo de servicio termina {Fecha(egreso)} (actualmente Baja); la RLFT da 30 días para pagarle su PTU, así que se incluye (ViaSUA 3.1).");

            // Nuevo stays false when there is no previous-period list or the NSS is not 11 digits.
            if (anteriores != null && nss.Length == 11)
                f.Nuevo = !anteriores.ContainsKey(nss);

            if (declarados != null && nss.Length == 11)
            {
                // Declared salaries are matched by the full NSS; a missing entry and a salary
                // change beyond the tolerance each add a warning.
                if (!declarados.TryGetValue(nss, out var que))
                    f.Avisos.Add("su NSS no venía en el archivo de declarados con que se calcularon estas participaciones; se calculó con los disponibles.");
                else if (que is > 0 && f.Sbc is > 0 && Math.Abs(que.Value - f.Sbc.Value) > Tolerancia)
                    f.Avisos.Add($"el SBC declarado cambió (${que:#,0.00} hoy vs ${f.Sbc:#,0.00} aquel reparto); se usa el vigente. Ojo en los menores: un salario corregido puede volver a incluirlo (ViaSUA 3.1).");
            }

            // Any block outranks warnings; a worker is OK only when both lists are empty.
            f.Estado = f.Bloqueos.Count > 0 ? "BLOQUEOS" : f.Avisos.Count > 0 ? "AVISOS" : "OK";
            r.Filas.Add(f);
        }

        // Workers from the previous period whose NSS is absent from this roster are listed as
        // leaving, ordered by the stored name.
        var enLista = r.Filas.Select(x => x.Nss).ToHashSet();
        if (anteriores != null)
            foreach (var a in anteriores.Where(a => !enLista.Contains(a.Key)).OrderBy(a => a.Value))
                r.Salen.Add($"{a.Value} ({a.Key})");
        return r;
    }

    /// <summary>Meses (yyyy-MM) que cubre [ini, fin].</summary>
    public static List<string> Meses(DateTime ini, DateTime fin)
    {
        var meses = new List<string>();
        // Starts at the first of ini's month, so a partial first month is included; e.g. 15 Jan to
        // 10 Mar 2024 gives 2024-01, 2024-02 and 2024-03, and fin before ini's month start gives
        // an empty list.
        var y = new DateTime(ini.Year, ini.Month, 1);
        while (y <= fin)
        {
            meses.Add(y.ToString("yyyy-MM"));
            y = y.AddMonths(1);
        }
        return meses;
    }
}
