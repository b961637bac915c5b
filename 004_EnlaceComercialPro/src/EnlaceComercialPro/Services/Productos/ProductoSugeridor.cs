/*
 * Suggests a store product for an invoice line in two steps: CandidatosAsync pulls the store's
 * active products that match the line's SAT key or any of its three longest words, then Mejor
 * scores them in memory and returns one suggestion or null. Both steps tokenize text with Limpiar
 * and Tokens, and Confianza turns the winning Puntuar score into a percentage that is checked
 * against minConfianza.
 */
namespace EnlaceComercialPro.Services.Productos;

using System.Globalization;
using System.Text;
using Dapper;
using Microsoft.Data.SqlClient;

/// <summary>
/// Sugiere el producto del sistema para una descripción y su ClaveProdServ (CFDI 4.0).
/// </summary>
public static class ProductoSugeridor
{
    /// <summary>
    /// Compared after Limpiar, so entries must be uppercase and unaccented.
    /// </summary>
    private static readonly string[] Stop = {
        "PARA","CON","LOS","LAS","DEL","UN","UNA","SE","EL","DE","CON",
        "CABLE","XML","SAT","QUE"
    };

    // ---------------- normalización / tokens ----------------
    public static string Limpiar(string? s)
    {
        // FormD splits accents off as combining marks, which are dropped below, so "CAÑÓN" becomes
        // "CANON"; every other non-alphanumeric character becomes a space.
        string f = (s ?? "").ToUpperInvariant().Normalize(NormalizationForm.FormD);
        var sb = new StringBuilder(f.Length);
        foreach (char ch in f) if (CharUnicodeInfo.GetUnicodeCategory(ch) != UnicodeCategory.NonSpacingMark) sb.Append(char.IsLetterOrDigit(ch) ? ch : ' ');
        return sb.ToString();
    }

    /// <summary>
    /// Keeps word order, which Puntuar relies on to weight the first token.
    /// </summary>
    public static string[] Tokens(string? s)
        => Limpiar(s).Split(' ', StringSplitOptions.RemoveEmptyEntries).Where(w => w.Length > 2 && !Stop.Contains(w)).ToArray();

    // mismo token con inflexión singular/plural ("TABLET"≈"TABLETS")
    public static bool EsMismaPalabra(string p1, string p2)
        => p1 == p2
            || p1 + "S" == p2
            || p2 + "S" == p1
            || p1 + "ES" == p2
            || p2 + "ES" == p1;

    // ---------------- puntuación ----------------
    public static int Puntuar(string[] palabras, ProductoCandidato c, string claveProdServ,
        string? nombreCandidato = null)
    {
        // For each word, an exact or plural match adds 18, plus 32 more for the first word;
        // otherwise a substring match either way adds 2. Words LAPTOP and DELL against "LAPTOPS
        // DELL" give 50 + 18 = 68.
        int score = 0; bool primeraPalabra = false;
        var nomToks = Tokens(nombreCandidato ?? c.Nombre);
        for (int idx = 0; idx < palabras.Length; idx++)
        {
            string pal = palabras[idx];
            bool inflexion = false;
            foreach (var nt in nomToks)
                if (EsMismaPalabra(pal, nt)) { score += 18; if (idx == 0) { score += 32; primeraPalabra = true; } inflexion = true; break; }
            if (!inflexion && nomToks.Any(nt => nt.Contains(pal) || pal.Contains(nt))) { score += 2; if (idx == 0) primeraPalabra = true; }
        }
        // Missing the first description word costs 46, but a substring hit on that word avoids the
        // penalty.
        if (!primeraPalabra) score -= 46;
        // A matching SAT key, trimmed and compared case-insensitively, adds 29.
        if (!string.IsNullOrEmpty(claveProdServ)
            && string.Equals((c.ClaveProdServ ?? "").Trim(), claveProdServ.Trim(), StringComparison.OrdinalIgnoreCase))
            score += 29;
        return score;
    }

    /// <summary>
    /// The divisor is the score of a perfect match, so a full match gives 62: the example above
    /// with a matching key scores 97, and 97 × 62 / 97 = 62. Scores below 18 give 0.
    /// </summary>
    public static int Confianza(int score, int numPalabras, bool conClaveSat)
        => score < 18 ? 0 : Math.Min(98, (int)Math.Round(score * 62.0 / Math.Max(1, numPalabras * 18 + 32 + (conClaveSat ? 29 : 0))));

    // ---------------- búsqueda de candidatos (SERVIDOR, plantilla fija) ----------------
    /// <summary>Una consulta por descripción + clave SAT de la fila.
    /// Candidatos con ProductID/Nombre/Clave_ProdServ/taxperc.</summary>
    public static async Task<List<ProductoCandidato>> CandidatosAsync(SqlConnection db,
        string descripcion, string claveProdServ, bool soloVenta = false, int top = 40)
    {
        // Only the three longest tokens go into the SQL, but Mejor later scores all tokens.
        var palabras = Tokens(descripcion).OrderByDescending(t => t.Length).Take(3).ToArray();
        var filtros = new List<string>();
        var p = new DynamicParameters();
        if (!string.IsNullOrEmpty(claveProdServ))
        {
            filtros.Add("ltrim(rtrim(cast(Clave_ProdServ as nvarchar(20)))) = @sat");
            p.Add("sat", claveProdServ.Trim());
        }
        for (int i = 0; i < palabras.Length; i++)
        {
            filtros.Add($"px.Nombre like @p{i}");
            p.Add($"p{i}", $"%{palabras[i]}%");
        }
        // With no SAT key and no usable word there is nothing to filter on, so no query runs.
        if (filtros.Count == 0) return new List<ProductoCandidato>();
        p.Add("top", Math.Clamp(top, 1, 80));
        string cond = soloVenta ? "and px.is_savable = 1" : "";
        string sql = $@"
select top (@top) px.ProductID as ProductID,
                  px.Nombre as Nombre,
                  ltrim(rtrim(cast(px.Clave_ProdServ as nvarchar(20)))) as ClaveProdServ,
                  px.taxperc as TaxPerc
from dbo.productsx px with (readuncommitted)
where px.dstatus = 'ACTIVO' and px.Activo = 'S' {cond}
  and px.StoreId = @@tiendaid
  and ({string.Join(" or ", filtros)})";
        var filas = await db.QueryAsync<ProductoCandidato>(sql, p);
        return filas.ToList();
    }

    // ---------------- IVA de la fila desde su taxperc ----------------
    /// <summary>16 de taxperc 0.16 o 16; null si no viene taxperc.</summary>
    public static decimal? IvaPct(decimal? taxPerc)
    {
        if (taxPerc is null) return null;
        decimal t = taxPerc.Value;
        // A value above 1 is read as a percent and anything else as a fraction: 0.16 and 16 both
        // give 16.
        return t > 1m ? t : t * 100m;
    }

    // ---------------- decisión ----------------
    /// <summary>Sugerencia única o null (sin sugerencia segura → se deja vacío).
    /// <paramref name="ivaPct"/>: se descartan los candidatos cuyo taxperc difiere
    /// de ese IVA; los que no traen taxperc se conservan. <paramref name="normalizarNombre"/> = la misma
    /// normalización de código del punto de venta (canónico igual al que venderá).</summary>
    public static ProductoSugerido? Mejor(string descripcion, string claveProdServ,
        IReadOnlyList<ProductoCandidato> cands, decimal? ivaPct = null,
        Func<string, string>? normalizarNombre = null, int minConfianza = 50)
    {
        var palabras = Tokens(descripcion);
        if (palabras.Length == 0 || cands == null || cands.Count == 0) return null;

        ProductoCandidato? best = null;
        int bestScore = -1, bestLen = 10_000;
        foreach (var c in cands)
        {
            // Candidates with a null TaxPerc pass the VAT filter, because the pattern does not
            // match.
            if (ivaPct != null && IvaPct(c.TaxPerc) is decimal tp && Math.Abs(tp - ivaPct.Value) > 0.01m) continue;
            var nom = normalizarNombre != null
                ? normalizarNombre(c.Nombre ?? "") : (c.Nombre ?? "");
            int s = Puntuar(palabras, c, claveProdServ, nom);
            int len = Tokens(nom).Length;
            // Ties go to the name with fewer tokens, which is the shorter and more exact one.
            if (s > bestScore || (s == bestScore && len < bestLen)) { best = c; bestScore = s; bestLen = len; }
        }
        if (best == null) return null;
        int conf = Confianza(bestScore, palabras.Length, !string.IsNullOrEmpty(claveProdServ));
        // Below minConfianza (default 50) no suggestion is returned.
        if (conf < minConfianza) return null;

        return new ProductoSugerido
        {
            ProductID = best.ProductID,
            Clave = best.Clave,
            Nombre = best.Nombre,
            Confianza = conf,
        };
    }
}
