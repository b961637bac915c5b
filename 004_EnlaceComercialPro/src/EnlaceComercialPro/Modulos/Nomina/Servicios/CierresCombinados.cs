/*
 * Combines the current closing's payroll with sibling closings that list the same employee code,
 * one code at a time, and collects everything in one Resultado. For each code, incidents are
 * deduplicated by type and day, and payments are grouped by type and number. Ordinary payments are
 * summed, while bonus concepts are taken once at their highest amount, or withheld. The current
 * closing is always first in each set, so its incidents win over sibling duplicates.
 */
namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public static class CierresCombinados
{
    public static Resultado Combinar(Parte actual, IEnumerable<Parte> hermanos, Reglas reglas)
    {
        var r = new Resultado();
        // Siblings sharing the current CierreId are dropped, so passing the current closing among
        // the siblings does not count it twice.
        var otros = hermanos.Where(h => h.CierreId != actual.CierreId).ToList();
        var bono = reglas.ConceptosBono.ToHashSet();
        // Only codes present in the current closing are processed; blank codes are skipped, and
        // the rest are trimmed and deduplicated ignoring case.
        foreach (var cod in actual.Codigos.Concat(actual.Incidencias.Select(i => i.Codigo)).Concat(actual.Pagos.Select(p => p.Codigo)).Where(x => !string.IsNullOrWhiteSpace(x)).Select(x => x.Trim()).Distinct(StringComparer.OrdinalIgnoreCase))
        {
            // Siblings match through their Codigos list alone, ignoring case but without trimming
            // the sibling's entries.
            var usados = otros.Where(h => h.Codigos.Contains(cod, StringComparer.OrdinalIgnoreCase)).ToList();
            var todos = new List<Parte> { actual }; todos.AddRange(usados);
            if (usados.Count > 0) { r.Combinados.Add(cod); foreach (var u in usados) r.CierresUsados.Add(u.CierreId); }
            // Reset per code. A "falta" at 08:00 and a "FALTA " at 14:00 on the same day give one
            // key, so the later one is skipped.
            var vistos = new HashSet<(string, DateTime)>();
            foreach (var ep in todos)
            {
                var incs = ep.Incidencias.Where(i => MismoCodigo(i.Codigo, cod)).Where(i => !vistos.Contains(ClaveIncidencia(i))).ToList();
                r.Incidencias.AddRange(incs);
                foreach (var i in incs) vistos.Add(ClaveIncidencia(i));
            }
            foreach (var g in todos.SelectMany(p => p.Pagos.Where(x => MismoCodigo(x.Codigo, cod)).Select(x => (p, x))).GroupBy(t => (t.x.Tipo, t.x.Numero)))
            {
                var (tipo, num) = g.Key;
                // Type 'P' bonus concepts are never summed.
                if (tipo == 'P' && bono.Contains(num))
                {
                    // If siblings took part and every closing in the set carries this bonus, no
                    // payment is added and a warning is written.
                    var todoBono = usados.Count > 0 && todos.All(p => p.Pagos.Any(x => MismoCodigo(x.Codigo, cod) && x.Tipo == tipo && x.Numero == num));
                    if (todoBono)
                    {
                        r.Avisos.Add(cod + "" + num + "");
                    }
                    else if (num == reglas.ConceptoPuntualidad && usados.Count > 0)
                    {
                        // Missing late-arrival entries count as zero. For example, 2 + 3 = 5
                        // against a tolerance of 4 withholds the bonus, while a tolerance of 5
                        // pays the highest amount.
                        var re = todos.Sum(p => p.Retardos.TryGetValue(cod, out var v) ? v : 0);
                        if (re > reglas.ToleranciaRetardos) r.Avisos.Add(cod + "" + re + "" + reglas.ToleranciaRetardos + "h).");
                        else r.Pagos.Add(new Pago(cod, tipo, num, g.Max(t => t.x.Importe)));
                    }
                    else r.Pagos.Add(new Pago(cod, tipo, num, g.Max(t => t.x.Importe)));
                }
                else r.Pagos.Add(new Pago(cod, tipo, num, g.Sum(t => t.x.Importe)));
            }
        }
        // Inserted at the front after all codes are processed; the closing ids come out ascending
        // because CierresUsados is a SortedSet.
        if (r.Combinados.Count > 0) r.Avisos.Insert(0, r.Combinados.Count + "" + string.Join("", r.CierresUsados.Select(x => string.Concat("", x.ToString()))) + "");
        return r;
    }

    private static (string, DateTime) ClaveIncidencia(Inc i) => (i.Tipo.Trim().ToUpperInvariant(), i.Fecha.Date);
    /// <summary>
    /// Trims both values and ignores case; two nulls compare equal.
    /// </summary>
    private static bool MismoCodigo(string a, string b) => string.Equals(a?.Trim(), b?.Trim(), StringComparison.OrdinalIgnoreCase);

    public sealed record Inc(string Codigo, string Tipo, decimal Valor, DateTime Fecha);
    public sealed record Pago(string Codigo, char Tipo, int Numero, decimal Importe);
    public sealed record Parte(int CierreId, IReadOnlyList<Inc> Incidencias, IReadOnlyList<Pago> Pagos, IReadOnlyCollection<string> Codigos, IReadOnlyDictionary<string, int> Retardos);
    public sealed record Reglas(IReadOnlyCollection<int> ConceptosBono, int ConceptoPuntualidad, int ToleranciaRetardos);

    public sealed class Resultado
    {
        public List<Inc> Incidencias { get; } = new(); public List<Pago> Pagos { get; } = new();
        public List<string> Combinados { get; } = new(); public SortedSet<int> CierresUsados { get; } = new(); public List<string> Avisos { get; } = new();
    }
}
