/*
 * Loads a company's rated tax types once with CargarAsync and then maps operator text to one of
 * them through Resolver. CargarAsync reads every Tipo_Impuesto row, keeps only those whose name
 * yields a rate through TasaDeNombre, and records the retention types and the first default.
 * Resolver tries, in order, empty text, exact name, IVA, catalog ID, retention and plain rate, and
 * returns null when none matches. Every ID it returns comes from Tipos.
 */
using System.Data;
using System.Globalization;
using System.Text.RegularExpressions;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Catálogo de Tipo_Impuesto de la empresa, leído de su propia base de datos.
/// Cada tipo lleva la tasa sacada de su nombre; se anotan los que llevan retención y el predeterminado.
/// Los IDs se toman siempre del catálogo de la empresa, nunca se asumen.
/// Si ningún tipo resuelve, se declara sin impuestos.
/// </summary>
public sealed class ImpuestosEmpresa
{
    public List<(long Id, string Texto, decimal Tasa)> Tipos { get; } = new();
    public HashSet<long> ConRetencion { get; } = new();
    public long? DefaultId { get; set; }
    public string? Impuesto => Tipos.FirstOrDefault(t => t.Id == DefaultId).Texto;

    // Tasa pura de un NOMBRE CFDI ("I.V.A. (8.000000%)" → 8; "I.V.A. (exento)" → 0).
    public static decimal? TasaDeNombre(string nombre)
    {
        // Takes the number inside parentheses before a percent sign, accepting comma or dot, so
        // "I.V.A. (16.000000%)" gives 16 after rounding to three places.
        var mm = Regex.Match(nombre ?? "", @"\((\d+(?:[.,]\d+)?)\s*%\)");
        if (mm.Success && decimal.TryParse(mm.Groups[1].Value.Replace(',', '.'), NumberStyles.Number, CultureInfo.InvariantCulture, out var t))
            return Math.Round(t, 3);
        var nl = (nombre ?? "").ToLowerInvariant();
        // Names without a parenthesized rate count as zero only when they say exento or tasa 0%;
        // otherwise the result is null.
        if (nl.Contains("exento") || nl.Contains("tasa 0%")) return 0m;
        return null;
    }

    public static async Task<ImpuestosEmpresa> CargarAsync(SqlConnection db, SqlTransaction? tx)
    {
        var e = new ImpuestosEmpresa();
        var filas = await db.QueryAsync<(long Id_Tipo_Impuesto, string Tipo_Impuesto, bool? Act_Pred_Zona, int Retencion)>(
            "SELECT Id_Tipo_Impuesto, Tipo_Impuesto, Act_Pred_Zona, Retencion FROM Tipo_Impuesto", null, tx);
        foreach (var r in filas)
        {
            var t = TasaDeNombre(r.Tipo_Impuesto);
            // Unrated types are skipped, so Resolver can never return them.
            if (t == null) continue;
            e.Tipos.Add((r.Id_Tipo_Impuesto, r.Tipo_Impuesto, t.Value));
            if (r.Retencion == 1) e.ConRetencion.Add(r.Id_Tipo_Impuesto);
            // The first default row in query order wins.
            if (r.Act_Pred_Zona == true && e.DefaultId == null) e.DefaultId = r.Id_Tipo_Impuesto;
        }
        return e;
    }

    // Forma comparable de un nombre de tipo para la coincidencia exacta.
    private static string SinAcentos(string s) => (s ?? "").ToLowerInvariant()
        .Replace("á", "a").Trim();

    // Texto pedido → tipo existente del catálogo (nunca sintetizado).
    //  - vacío → predeterminado;
    //  - IVA: el primer tipo del catálogo con "iva" en el nombre;
    //  - un ID del catálogo (sin "@") → ese tipo;
    //  - retención: por tasa entre los tipos con retención; si hay varios, se desambigua
    //    con la segunda tasa del texto;
    //  - número: tasa entre los tipos sin retención que no son IVA ni "r.g.o.".
    public (long Id, decimal Tasa)? Resolver(string? texto)
    {
        var s = (texto ?? "").Trim();
        // CargarAsync sets DefaultId only from a row it has just added to Tipos, so this lookup
        // finds it.
        if (s.Length == 0)
            return DefaultId == null
                ? null
                : ((long, decimal)?)(Tipos.First(x => x.Id == DefaultId.Value) is var d ? (d.Id, d.Tasa) : (DefaultId.Value, 0m));

        var x = Tipos.FirstOrDefault(q => SinAcentos(q.Texto) == SinAcentos(s));       // coincidencia exacta
        // FirstOrDefault yields a default tuple with null Texto when nothing matches.
        if (x.Texto != null) return (x.Id, x.Tasa);

        var sn = s.ToLowerInvariant();
        if (sn.Contains("iva"))  // IVA: primer tipo del catálogo con IVA en el nombre
        {
            // Any text containing iva picks the first IVA type in catalog order, whatever rate the
            // text names.
            var q = Tipos.FirstOrDefault(x => x.Texto.ToLowerInvariant().Contains("iva"));
            if (q.Texto != null) return (q.Id, q.Tasa);
            return null;
        }

        if (long.TryParse(s, out var notaId) && Tipos.Any(x => x.Id == notaId) && !s.EndsWith("@"))
        {
            var d0 = Tipos.First(x => x.Id == notaId);
            // IDs 0, 8 and 33 are not returned here and fall through to the retention and rate
            // rules.
            if (notaId > 33 || !new long[] { 0, 8, 33 }.Contains(notaId)) return (d0.Id, d0.Tasa);
        }

        if (sn.Contains("ret") || sn.Contains("(-"))
        {
            var tasaTr = TasaDeNombre(s);
            if (tasaTr == null) return null;
            var cand = Tipos.Where(x => x.Tasa == tasaTr.Value && ConRetencion.Contains(x.Id)).ToList();
            var trHv = Regex.Matches(s, @"\((\d+(?:[.,]\d+)?)\s*%\)");
            // With two rates, e.g. "Ret (4%) (10.6667%)", the second is cut to "10.6" and kept
            // only if it leaves at least one candidate.
            if (trHv.Count >= 2 && cand.Count > 1)
            {
                var pr = trHv[1].Groups[1].Value.Replace(',', '.');
                var pref = cand.Where(x => x.Texto.Replace(',', '.').Contains(pr.Length > 4 ? pr[..4] : pr)).ToList();
                if (pref.Count > 0) cand = pref;
            }
            // Zero or several remaining candidates give null rather than a guess.
            return cand.Count == 1 ? (cand[0].Id, cand[0].Tasa) : ((long, decimal)?)null;
        }

        // Spaces and @ are removed, so "8 @" reads as 8.
        if (decimal.TryParse(sn.Replace("@", "").Replace(" ", "").Trim().Replace(',', '.'), NumberStyles.Number, CultureInfo.InvariantCulture, out var tasa))
        {
            var porTasa = tasa == Math.Round(tasa) ? Math.Round(tasa, 3) : tasa;
            var cands = Tipos.Where(x => x.Tasa == porTasa && !ConRetencion.Contains(x.Id)
                && !x.Texto.ToLowerInvariant().Contains("iva") && !x.Texto.ToLowerInvariant().Contains("r.g.o.")).ToList();
            // Several matches return the first in catalog order.
            if (cands.Count > 0) return (cands[0].Id, cands[0].Tasa);
        }
        return null;
    }
}
