/*
 * Reads an SUA payment statement PDF, rebuilds its text as visual lines, and turns each worker row
 * plus the amount line below it into per-NSS sums inside a CedulaSua. Parse drives the flow:
 * LineasDeLaPagina yields the lines of each page, and the joined text decides the type (EBA when
 * the worker-quota heading appears, otherwise EMA), the period, the employer registration and
 * whether the file is accepted. ParsearTrabajadores then accumulates the amounts by the file's
 * type, and TotalDeLaFirma reads the printed footer total. Workers found on several rows are
 * summed under one NSS, and those whose parts do not rebuild their total within 0.02 are listed as
 * inconsistent.
 */
using System.Text;
using System.Text.RegularExpressions;
using UglyToad.PdfPig;
using UglyToad.PdfPig.Content;
using EnlaceComercialPro.Modulos.Personal.Servicios;

namespace SynoBex.Modulos.Personal.Servicios;

/// <summary>
/// Parser de la cédula de pago SUA: pólizas PDF con el detalle de las cuotas
/// del IMSS (EMA/EBA).
/// </summary>
public static class CedulaSuaParser
{
    /// <summary>Páginas y palabras máximas leídas de la cédula.</summary>
    private const int MaxPaginas = 300;

    /// <summary>
    /// Despite its name, this caps the number of collected lines, not words; both the inner and the
    /// outer loop in Parse check it.
    /// </summary>
    private const int MaxPalabras = 60_000;

    private const int MaxCaracteresLinea = 30_000;

    // Tope de tiempo de las regex compiladas.
    private static readonly TimeSpan TiempoRegex = TimeSpan.FromMilliseconds(250);

    /// <summary>
    /// Worker row: an 11-digit NSS, a one- or two-digit field, a number starting with 1, free text,
    /// and a dd-dd-dd style date at the end; group 1 becomes the dictionary key.
    /// </summary>
    private static readonly Regex FilaTrabajador = new(
        @"^(\d{11})\s+(\d{1,2})\s+(1\s+[\d,]+\.\d{2})\s+(.+?)\s+(\d{2}\s*-\s*\d{2}\s*-\s*\d{2})$",
        RegexOptions.Compiled, TiempoRegex);

    /// <summary>
    /// Movement date whose first two parts may be XX; only the last two-digit part is captured.
    /// </summary>
    private static readonly Regex FechaMov = new(
        @"^(?:\d{2}|XX)\s*-\s*(?:\d{2}|XX)\s*-\s*(\d{2})$", RegexOptions.Compiled, TiempoRegex);

    /// <summary>
    /// Two money amounts separated by whitespace.
    /// </summary>
    private static readonly Regex EuroSimple = new(
        @"^([\d,]+\.\d{2})\s+([\d,]+\.\d{2})$", RegexOptions.Compiled, TiempoRegex);

    /// <summary>
    /// Money amount with an optional integer part and exactly two decimals, such as 1,234.50 or
    /// .50.
    /// </summary>
    private static readonly Regex MoneyTok = new(
        @"^[\d,]*\.\d{2}$", RegexOptions.Compiled, TiempoRegex);

    /// <summary>
    /// Plain integer or decimal number without thousands separators.
    /// </summary>
    private static readonly Regex CantTok = new(
        @"^\d+(\.\d+)?$", RegexOptions.Compiled, TiempoRegex);

    private static readonly Regex EncabezadoTrabajador = new(
        @"\([^)]*\)\s*[A-ZÑ]\s+SUA TU TRABAJADOR\s+([A-ZÑ0-9]+)\s+(.+?)\s+CURP\s+([A-Z]{4}[ \dXY]{6}[A-Z]{6}[\dX])(?:[^A-Z]*([A-ZÑ]{1,2}))?\s+INCIDENCIAS\s*(.*)$",
        RegexOptions.Compiled, TiempoRegex);

    /// <summary>
    /// An amount with six decimals followed later by a two-decimal amount; the first token matching
    /// this starts collection in TokenizarMontos.
    /// </summary>
    private static readonly Regex SbcSale = new(
        @"^[ \d,]*\.\d+\s+([\d,]*\.\d{6})\b(.*?)[\d,]+\.\d{2}\s*$",
        RegexOptions.Compiled, TiempoRegex);

    /// <summary>Lee una póliza y devuelve el detalle de las cuotas pagadas.
    /// Lanza InvalidDataException si el PDF no es una cédula SUA conocida.</summary>
    public static CedulaSua Parse(Stream stream, string nombreArchivo)
    {
        // Every visual line in reading order; ParsearTrabajadores walks this list by index.
        List<string> lineas = [];
        // The same lines joined with newlines, used for the document-wide searches for type,
        // period, registration and footer total.
        StringBuilder texto = new();

        using PdfDocument doc = PdfDocument.Open(stream);
        int paginaActual = 0;

        foreach (Page page in doc.GetPages())
        {
            // Pages beyond MaxPaginas are ignored rather than rejected.
            if (++paginaActual > MaxPaginas)
            {
                break;
            }

            foreach (string linea in LineasDeLaPagina(page))
            {
                lineas.Add(linea);
                _ = texto.Append(linea).Append('\n');

                // Stops mid-page once the cap is reached; the check after the inner loop then
                // leaves the page loop too.
                if (lineas.Count >= MaxPalabras)
                {
                    break;
                }
            }

            if (lineas.Count >= MaxPalabras)
            {
                break;
            }
        }

        string textoCompleto = texto.ToString();

        // The type is chosen before the file is validated, and everything later in the parse
        // branches on it.
        CedulaSua ced = new()
        {
            Archivo = nombreArchivo,
            Tipo = textoCompleto.Contains("PAGO DE CUOTAS OBRERO") ? "EBA" : "EMA",
        };

        // Period and registration are the first word after their labels; when a label is absent
        // the property keeps its default.
        Match m = Regex.Match(textoCompleto, @"PERIODO DE PAGO:\s*(\w+)");

        if (m.Success)
        {
            ced.Periodo = m.Groups[1].Value;
        }

        m = Regex.Match(textoCompleto, @"REGISTRO PATRONAL:\s*(\w+)");

        if (m.Success)
        {
            ced.Registro = m.Groups[1].Value;
        }

        // Either marker is enough to accept the file; a PDF with neither is rejected only after
        // all of its text has been read.
        if (!textoCompleto.Contains("ESTUDIO DE RESUMEN")
            && !textoCompleto.Contains("ACUSE DE RECIBO DE PAGO"))
        {
            throw new InvalidDataException(
                "El archivo no es una cédula SUA (EMA/EBA) reconocida.");
        }

        // Must run after Tipo is set, because Tipo selects the dictionary and the column layout.
        ParsearTrabajadores(lineas, ced);
        ced.TotalImpreso = TotalDeLaFirma(textoCompleto, ced.Tipo);

        return ced;
    }

    /// <summary>Firma del pie: EMA trae el "TOTAL" del Pase C; EBA, el "Total a
    /// pagar" de la hoja de aportaciones (Pase A) más el "IMPORTE TOTAL" del
    /// acuse. Es la referencia que demuestra la conservación de totales.</summary>
    private static double? TotalDeLaFirma(string texto, string tipo)
    {
        if (tipo == "EBA")
        {
            // For EBA both totals are added, a missing one counting as 0, and the result is null
            // only when neither is found. Example: Total a pagar $1,000.00 and IMPORTE TOTAL:
            // 250.00 give 1250.
            Match pase = Regex.Match(texto, @"Total a pagar \$\s*([\d,]+\.\d{2})");
            Match acuse = Regex.Match(texto, @"IMPORTE TOTAL:\s*([\d,]+\.\d{2})");

            return pase.Success || acuse.Success
                ? (pase.Success ? SuaTexto.ParseMoney(pase.Groups[1].Value) : 0)
                + (acuse.Success ? SuaTexto.ParseMoney(acuse.Groups[1].Value) : 0)
                : null;
        }

        // For EMA the total right after the signature label is preferred; otherwise the first
        // TOTAL followed by an amount anywhere in the text is taken.
        Match m = Regex.Match(texto, @"16 FIRMAS\s+TOTAL\s+([\d,]+\.\d{2})");

        if (!m.Success)
        {
            m = Regex.Match(texto, @"\bTOTAL\s+([\d,]+\.\d{2})");
        }

        return m.Success ? SuaTexto.ParseMoney(m.Groups[1].Value) : null;
    }

    /// <summary>PdfPig ordena por posición; agrupar por baseline con tolerancia
    /// une las palabras de una misma línea óptica en una sola fila.</summary>
    private static IEnumerable<string> LineasDeLaPagina(Page page)
    {
        // At most 8000 words per page, sorted top to bottom (larger Bottom first) and then left to
        // right.
        List<Word> palabras = [.. page.GetWords().Take(8000)
            .OrderByDescending(w => w.BoundingBox.Bottom)
            .ThenBy(w => w.BoundingBox.Left)];

        List<(double Y, List<Word> P)> filas = [];

        foreach (Word w in palabras)
        {
            // A word joins the current row when its baseline lies within 3 units of the baseline
            // that opened the row; Y never moves, so a drifting line splits once it strays more
            // than 3 units from where it started.
            if (filas.Count > 0 && (filas[^1].Y - w.BoundingBox.Bottom) is var d && Math.Abs(d) <= 3)
            {
                filas[^1].P.Add(w);
            }
            else
            {
                filas.Add((w.BoundingBox.Bottom, [w]));
            }
        }

        // Each row is re-sorted by Left before joining, because the tolerance can merge words that
        // arrived out of horizontal order; empty rows are dropped.
        return filas.Select(r => string.Join(' ',
            r.P.OrderBy(p => p.BoundingBox.Left).Select(p => p.Text)).Trim())
            .Where(s => s.Length > 0);
    }

    private static void ParsearTrabajadores(List<string> lineas, CedulaSua ced)
    {
        // i advances by one on lines that do not yield a worker, and after a processed worker it
        // jumps straight to the next worker row.
        int i = 0;

        while (i < lineas.Count)
        {
            Match fila = FilaTrabajador.Match(lineas[i].Trim());

            if (!fila.Success)
            {
                i++;
                continue;
            }

            // Inserts dashes after the first 2 and 8 digits: 12345678901 becomes 12-345678-901.
            string nss = Regex.Replace(fila.Groups[1].Value, @"(\d{2})(\d{6})(\d)", "$1-$2-$3");
            List<string> nomToks = [.. fila.Groups[4].Value
                .Split(' ', StringSplitOptions.RemoveEmptyEntries)];

            // A final token of 16 or more characters is dropped before the name split.
            if (nomToks.Count > 0 && nomToks[^1].Length >= 16)
            {
                nomToks.RemoveAt(nomToks.Count - 1);
            }

            // Only the given-name part of the split is kept.
            string nombre = SuaTexto.SplitApellidosNombre(string.Join(' ', nomToks), 4).Nombre;

            List<string>? toks = null;
            int j = i + 1;

            // The amount line is searched for in the next four lines; the first with at least 8
            // tokens is used and j stays on it.
            for (; j < lineas.Count && j <= i + 4; j++)
            {
                List<string> cand = TokenizarMontos(lineas[j].Trim());

                if (cand.Count < 8)
                {
                    continue;
                }

                toks = cand;
                break;
            }

            // Without an amount line the row is skipped and scanning resumes on the very next
            // line.
            if (toks == null)
            {
                i++;
                continue;
            }

            double[] vals = [.. toks.Select(SuaTexto.ParseMoney)];
            // vals[0] is always summed as days; vals[1], when present, seeds the base wage kept as
            // Sdi.
            double sbc = vals.Length > 1 ? vals[1] : 0;
            int siguiente = j + 1;

            // Lines up to the next worker row belong to this worker; siguiente ends on that row,
            // or past the last line, and becomes the next i.
            for (; siguiente < lineas.Count; siguiente++)
            {
                string t = lineas[siguiente].Trim();

                if (FilaTrabajador.IsMatch(t))
                {
                    break;
                }

                Match mv = FechaMov.Match(t);

                if (mv.Success && mv.Groups[3].Success)
                {
                    sbc = Math.Max(sbc, SuaTexto.ParseMoney(mv.Groups[3].Value));
                }
            }

            // k is the first index from 2 onward whose token contains a decimal point; columns 1
            // to k-1 are not summed into any field.
            int k = 2;

            while (k < toks.Count && !toks[k].Contains('.'))
            {
                k++;
            }

            int valsFixed = vals.Length - k;

            // EMA needs at least 7 columns from k. With 30 or more each branch except Cf, Rt and
            // Gps takes two summed columns; with 7 to 29, one column per branch. The last value is
            // always the row total.
            if (ced.Tipo == "EMA" && valsFixed >= 7)
            {
                // Repeated rows for one NSS add into the same record; the name is overwritten by
                // the latest row and Sdi keeps the largest base seen.
                if (!ced.Ema.TryGetValue(nss, out TrabajadorEma? e))
                {
                    ced.Ema[nss] = e = new TrabajadorEma { Nss = nss };
                }

                e.Nombre = nombre;
                e.Dias += vals[0];

                if (valsFixed >= 30)
                {
                    e.Cf += vals[k];
                    e.Exc += vals[k + 1] + vals[k + 2];
                    e.Pd += vals[k + 3] + vals[k + 4];
                    e.Gmp += vals[k + 5] + vals[k + 6];
                    e.Rt += vals[k + 7];
                    e.Iv += vals[k + 8] + vals[k + 9];
                    e.Gps += vals[k + 10];
                }
                else
                {
                    e.Cf += vals[k];
                    e.Exc += vals[k + 1];
                    e.Pd += vals[k + 2];
                    e.Gmp += vals[k + 3];
                    e.Rt += vals[k + 4];
                    e.Iv += vals[k + 5];
                    e.Gps += vals[k + 6];
                }

                e.Total += vals[^1];
                e.Sdi = Math.Max(e.Sdi, sbc);
            }
            else if (ced.Tipo == "EBA" && valsFixed >= 6)
            {
                if (!ced.Eba.TryGetValue(nss, out TrabajadorEba? b))
                {
                    ced.Eba[nss] = b = new TrabajadorEba { Nss = nss };
                }

                b.Nombre = nombre;
                b.Dias += vals[0];
                b.Retiro += vals[k];
                b.CyvPat += vals[k + 1];
                b.CyvObr += vals[k + 2];
                b.SubtotalRcv += vals[k + 3];
                b.Amortizacion += vals[^2];
                b.AportPat += vals[^1] - vals[^2];
                b.Total += vals[k + 3] + vals[^1];
                b.Sdi = Math.Max(b.Sdi, sbc);
            }

            i = siguiente;
        }

        // Checks run after all rows are summed, so a worker split across rows is judged on the
        // totals; 0.02 absorbs cent rounding.
        foreach (TrabajadorEma e in ced.Ema.Values)
        {
            if (Math.Abs(e.Cf + e.Exc + e.Pd + e.Gmp + e.Rt + e.Iv + e.Gps - e.Total) > 0.02)
            {
                ced.NssInconsistentes.Add(e.Nss);
            }
        }

        foreach (TrabajadorEba b in ced.Eba.Values)
        {
            // An EBA worker is flagged when the three RCV parts miss the printed subtotal or the
            // parts fail to rebuild Total.
            double rcv = b.Retiro + b.CyvPat + b.CyvObr;
            double tot = b.SubtotalRcv + b.AportPat + b.Amortizacion;

            if (Math.Abs(rcv - b.SubtotalRcv) > 0.02 || Math.Abs(tot - b.Total) > 0.02)
            {
                ced.NssInconsistentes.Add(b.Nss);
            }
        }
    }

    /// <summary>Tokeniza los montos del renglón de un trabajador: desde el
    /// primer importe reconocido hasta el primer token que ya no lo es.</summary>
    private static List<string> TokenizarMontos(string linea)
    {
        string[] partes = [.. linea.Split(' ', StringSplitOptions.RemoveEmptyEntries)];
        List<string> toks = [];
        // Turns true at the first SbcSale token; before that, money tokens are skipped, after it
        // they end the scan.
        bool ocultar = false;

        foreach (string v in partes)
        {
            if (!ocultar && (EuroSimple.IsMatch(v) || MoneyTok.IsMatch(v)))
            {
                continue;
            }

            // These label words are skipped wherever they appear.
            if (v is "FOLIO" or "DE" or "MC")
            {
                continue;
            }

            // A plain number, a money token after collection has begun, or a worker header ends
            // the line.
            if (CantTok.IsMatch(v)
                || (ocultar && MoneyTok.IsMatch(v))
                || EncabezadoTrabajador.IsMatch(v))
            {
                break;
            }

            if (SbcSale.IsMatch(v))
            {
                toks.Add(v);
                ocultar = true;
            }
            else if (ocultar)
            {
                break;
            }
        }

        return toks;
    }
}
