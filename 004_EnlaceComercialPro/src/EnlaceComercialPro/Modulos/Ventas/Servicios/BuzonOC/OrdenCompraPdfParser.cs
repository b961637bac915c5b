/*
 * Turns a purchase-order PDF into an OcExtraida by reading each word with its page position,
 * grouping words into rows by height, and sorting row words into columns anchored on a detected
 * header row. Parse drives a fixed sequence: read rows from up to 20 pages, scan every row for
 * header data, read detail lines and then totals, append the period to descriptions, and finally
 * check that the figures add up. Every step writes into the same OcExtraida, and later steps rely
 * on fields earlier ones filled, such as Periodo, Fecha, Subtotal and Iva. DesdeJsonIa builds the
 * same result from a JSON reading instead, reusing the period and check steps. Every regex carries
 * the shared 2.5-second timeout.
 */
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using UglyToad.PdfPig;
using UglyToad.PdfPig.Content;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

/// <summary>
/// Extractor de datos relevantes de un PDF de orden de compra.
/// Funciona por recónciliación de coordenadas: no asume un orden de columnas fijo.
///
/// Lee las PALABRAS del PDF (con su posición), las agrupa en renglones por la
/// coordenada vertical, y usa el renglón de encabezados (Item / Descripción /
/// Precio / Cantidad / Importe) como "anclas" para saber a qué columna pertenece
/// cada palabra de los renglones de detalle.
/// </summary>
public static class OrdenCompraPdfParser
{
    /// <summary>
    /// Page cap for Parse; once it is passed, reading stops and a note is added to Observaciones.
    /// </summary>
    private const int AtMaxPaginas = 20;
    /// <summary>
    /// Cap on detail lines, shared by the PDF path and the JSON path.
    /// </summary>
    private const int AtMaxLineas = 300;
    /// <summary>
    /// Applied through Take to the words of each page, so it counts words rather than characters.
    /// </summary>
    private const int AtMaxCaracteres = 20_000;
    /// <summary>
    /// Two words join the same row when their bottoms differ by at most this many PDF units from
    /// the row's first word.
    /// </summary>
    private const double AtToleranciaRenglon = 2.5;

    /// <summary>
    /// Match timeout given to every regex in the class, both the precompiled fields and the inline
    /// Regex calls.
    /// </summary>
    private static readonly TimeSpan AtExpReg = TimeSpan.FromSeconds(2.5);

    /// <summary>
    /// Regex precompilado para reconocer una cadena que es sólo un número.
    /// </summary>
    private static readonly Regex _reSoloNumero =
        new(@"^[+-]?\d+(\.\d+)?$", RegexOptions.Compiled, AtExpReg);

    /// <summary>Un RFC dentro de un texto, para localizar al comprador y al proveedor.</summary>
    private static readonly Regex _reRfcTexto =
        new(@"\b([A-ZÑ&]{3,4})[- ]?(\d{6})[- ]?([A-Z0-9]{3})\b",
            RegexOptions.Compiled, AtExpReg);

    /// <summary>
    /// Captures a token of three or more letters, digits or hyphens after "ORDEN DE COMPRA" or
    /// "PURCHASE ORDER", skipping an optional "No."/"#" and colon; with IgnoreCase the character
    /// classes also accept lowercase.
    /// </summary>
    private static readonly Regex _reNumeroOc = new(
        @"(?:ORDEN\s+DE\s+COMPRA|PURCHASE\s+ORDER)\s*(?:N[OoÚú]\.?|#)?\s*:?\s*([A-Z0-9][A-Z0-9-]{2,})",
        RegexOptions.IgnoreCase | RegexOptions.Compiled, AtExpReg);

    /// <summary>
    /// Same shape as the order-number pattern, keyed on "REQUISICIÓN" or "REQUISITION"; its match
    /// wins over _reRequirente because it is tried first.
    /// </summary>
    private static readonly Regex _reRequisicion = new(
        @"(?:REQUISICI[ÓO]N|REQUISITION)\s*(?:N[OoÚú]\.?|#)?\s*:?\s*([A-Z0-9][A-Z0-9-]{2,})",
        RegexOptions.IgnoreCase | RegexOptions.Compiled, AtExpReg);

    /// <summary>
    /// Fallback source for Requisicion, read only when _reRequisicion found nothing in the same or
    /// any earlier row.
    /// </summary>
    private static readonly Regex _reRequirente = new(
        @"(?:REQUERIMIENTO\s*/\s*SOLICITANTE|SOLICITANTE)\s*:?\s*([A-Z0-9][A-Z0-9-]{2,})",
        RegexOptions.IgnoreCase | RegexOptions.Compiled, AtExpReg);

    /// <summary>
    /// After FECHA or DATE, skips any non-digit, non-colon text, then captures day, separator, a
    /// month of 1 to 10 letters or digits, an optional dot, separator and a 2 to 4 digit year, e.g.
    /// "12-MAR-2025" or "03/04/2025".
    /// </summary>
    private static readonly Regex _reFecha = new(
        @"\b(?:FECHA|DATE)\b[^:\d]*:?\s*(\d{1,2}[-/ .][0-9A-Za-z]{1,10}\.?[-/ .]\d{2,4})",
        RegexOptions.IgnoreCase | RegexOptions.Compiled, AtExpReg);

    /// <summary>
    /// Folio of at least three digits; used only to build NumeroOC when no order-number label is
    /// found.
    /// </summary>
    private static readonly Regex _reFolio = new(
        @"\bFOLIO\s*:?\s*(\d{3,})",
        RegexOptions.IgnoreCase | RegexOptions.Compiled, AtExpReg);

    /// <summary>
    /// Series of one to five letters; prefixed to the folio in that same fallback.
    /// </summary>
    private static readonly Regex _reSerie = new(
        @"\bSERIE\s*:?\s*([A-Z]{1,5})\b",
        RegexOptions.IgnoreCase | RegexOptions.Compiled, AtExpReg);

    /// <summary>
    /// Captures everything after the label's colon to the end of the row, so the whole rest of the
    /// row becomes the candidate customer name.
    /// </summary>
    private static readonly Regex _reCliente = new(
        @"\b(?:CLIENTE|COMPRADOR|PURCHASER|CUSTOMER)\b\s*:\s*(.+)$",
        RegexOptions.IgnoreCase | RegexOptions.Compiled, AtExpReg);

    /// <summary>
    /// Two-digit pairs joined by a hyphen, e.g. "01-15"; used both to find the order period and to
    /// tell whether a description already carries one.
    /// </summary>
    private static readonly Regex _reRangoPeriodo =
        new(@"\b\d{2}\s*-\s*\d{2}\b", RegexOptions.IgnoreCase | RegexOptions.Compiled, AtExpReg);

    /// <summary>
    /// A whole token of 2 to 4 letters, e.g. "MXN", taken as a currency code when it trails a
    /// description.
    /// </summary>
    private static readonly Regex _reMonedaSola = new(
        @"^[A-Z]{2,4}$", RegexOptions.IgnoreCase | RegexOptions.Compiled, AtExpReg);

    /// <summary>El porcentaje de IVA escrito en el renglón del impuesto.</summary>
    private static readonly Regex _reIvaPorcentaje = new(
        @"(\d{1,2}(?:\.\d+)?)\s*%", RegexOptions.Compiled, AtExpReg);

    /// <summary>Un nombre de empresa, reconocible por su razón social.</summary>
    private static readonly Regex _reNombreEmpresa = new(
        @"\b(?:S\.?\s*A\.?|S\.?\s*DE\s+R\.?\s*L\.?|S\.?\s*C\.?|INC\.?|LLC)\b",
        RegexOptions.IgnoreCase | RegexOptions.Compiled, AtExpReg);

    /// <summary>
    /// Líneas tipo "(2 EA)" o "(0.25 KGS)": la cantidad de la unidad de medida.
    /// </summary>
    private static readonly Regex _reAbrevUnidad =
        new(@"(\d+(?:\.\d+)?)\s*[A-Za-zÑñ]{1,4}$", RegexOptions.Compiled, AtExpReg);

    /// <summary>
    /// Keys are three-letter month prefixes in Spanish and English; AtInterpretarFecha cuts the
    /// month text to three characters before looking it up, so "MARZO" and "MARCH" both resolve
    /// through "MAR".
    /// </summary>
    private static readonly Dictionary<string, int> _mesesFecha =
        new(StringComparer.OrdinalIgnoreCase)
        {
            ["ENE"] = 1, ["JAN"] = 1,
            ["FEB"] = 2,
            ["MAR"] = 3,
            ["ABR"] = 4, ["APR"] = 4,
            ["MAY"] = 5,
            ["JUN"] = 6,
            ["JUL"] = 7,
            ["AGO"] = 8, ["AUG"] = 8,
            ["SEP"] = 9, ["SET"] = 9,
            ["OCT"] = 10,
            ["NOV"] = 11,
            ["DIC"] = 12, ["DEC"] = 12
        };

    /// <summary>Palabras del renglón de encabezados y la columna que anclan.</summary>
    private static readonly Dictionary<string, Columna> _encabezados = new()
    {
        ["DESCRIPCION"] = Columna.Descripcion, ["DESCRIPCIÓN"] = Columna.Descripcion,
        ["DESCRIPTION"] = Columna.Descripcion, ["CONCEPTO"] = Columna.Descripcion,
        ["MONEDA"] = Columna.Moneda, ["CURRENCY"] = Columna.Moneda,
        ["PRECIO"] = Columna.Precio, ["PRICE"] = Columna.Precio, ["UNITARIO"] = Columna.Precio,
        ["UNIT"] = Columna.Precio, ["VALOR"] = Columna.Precio,
        ["CANTIDAD"] = Columna.Cantidad, ["QUANTITY"] = Columna.Cantidad,
        ["CANT"] = Columna.Cantidad, ["QTY"] = Columna.Cantidad,
        ["IMPORTE"] = Columna.Importe, ["AMOUNT"] = Columna.Importe, ["TOTAL"] = Columna.Importe,
        ["ITEM"] = Columna.Item, ["CODIGO"] = Columna.Item, ["CÓDIGO"] = Columna.Item,
        ["CLAVE"] = Columna.Item, ["PARTIDA"] = Columna.Item,
        ["UNIDAD"] = Columna.Unidad, ["UNIDADES"] = Columna.Unidad, ["UOM"] = Columna.Unidad,
        ["UM"] = Columna.Unidad
    };

    /// <summary>Una palabra con su posición en la página (origen abajo-izquierda).</summary>
    private record Palabra(string Texto, double X, double Y);

    /// <summary>Renglón: conjunto de palabras con la misma coordenada vertical.</summary>
    private record Renglon(double Y, List<Palabra> Palabras)
    {
        /// <summary>
        /// Rebuilt on each access from the words in left-to-right order, so words added after the
        /// row was created are included.
        /// </summary>
        public string Texto => string.Join(" ", Palabras.OrderBy(p => p.X).Select(p => p.Texto));
    }

    /// <summary>
    /// Identifies which anchor a word belongs to; Item is also the default for words left of every
    /// anchor.
    /// </summary>
    private enum Columna
    {
        Item = 0,
        Descripcion = 1,
        Moneda = 2,
        Precio = 3,
        Cantidad = 4,
        Importe = 5,
        Unidad = 6,
    }

    // -------------------------------------------------------------------
    // Parser base (PDF legado)
    // -------------------------------------------------------------------

    public static OcExtraida Parse(Stream pdfStream)
    {
        // Single result object filled in place by every later step.
        var r = new OcExtraida();
        var renglones = new List<Renglon>();

        try
        {
            // Page order matters, because AtObtenerRenglones shifts each page below the previous
            // one using the page number.
            using var doc = PdfDocument.Open(pdfStream);
            int pag = 0;
            foreach (Page page in doc.GetPages())
            {
                if (++pag > AtMaxPaginas)
                {
                    r.Observaciones.Add($"Se leyeron solo las primeras {AtMaxPaginas} páginas del PDF.");
                    break;
                }
                renglones.AddRange(AtObtenerRenglones(page, pag));
            }
        }
        catch (Exception ex) when (ex is not OutOfMemoryException)
        {
            // Any read failure other than running out of memory, including a regex timeout inside
            // row building, comes out as InvalidDataException with the cause kept as the inner
            // exception.
            throw new InvalidDataException("No se pudo leer el archivo como PDF válido.", ex);
        }

        // A scanned PDF with no text layer yields no words and ends here.
        if (renglones.Count == 0)
            throw new InvalidDataException("El PDF no contiene texto extraíble.");

        // Must run first, because AtCompletarPeriodo uses the Periodo and Fecha it finds and
        // AtCalcularCuadre reports a missing NumeroOC.
        AtBuscarDatosFiscales(renglones, r);
        // Also fills Subtotal, Descuento, Iva and Total, because it hands off to AtBuscarTotales
        // when it reaches the totals row.
        AtExtraerLineas(renglones, r);
        AtCompletarPeriodo(r);
        AtCalcularCuadre(r);
        return r;
    }

    // -------------------------------------------------------------------
    // Renglones: coordenada vertical + clasificación de cada palabra
    // -------------------------------------------------------------------

    private static IEnumerable<Renglon> AtObtenerRenglones(Page page, int nPag)
    {
        // Cada página se reporta con y=0 en SU PROPIO fondo. Se desplaza cada página
        // para que sus renglones queden debajo de todos los de la página anterior.
        double desplazamiento = -(nPag - 1) * 10_000d;

        // Sorting from the top of the page down and then left to right lets the loop below build
        // rows in one pass. Example: a word on page 2 with Bottom 700 gets Y = 700 - 10,000 =
        // -9,300, which sorts below every row of page 1.
        var palabras = page.GetWords()
            .Take(AtMaxCaracteres)
            .Select(w => new Palabra(w.Text, w.BoundingBox.Left,
                                 w.BoundingBox.Bottom + desplazamiento))
            .OrderByDescending(p => p.Y)
            .ThenBy(p => p.X)
            .ToList();

        var renglones = new List<Renglon>();
        foreach (var p in palabras)
        {
            // Compares with the Y of the row's first word rather than a running average, so a
            // slowly drifting baseline can start a new row.
            if (renglones.Count > 0 && Math.Abs(renglones[^1].Y - p.Y) <= AtToleranciaRenglon)
                renglones[^1].Palabras.Add(p);
            else
                renglones.Add(new Renglon(p.Y, new List<Palabra> { p }));
        }

        return renglones;
    }

    // -------------------------------------------------------------------
    // Datos fiscales
    // -------------------------------------------------------------------

    private static void AtBuscarDatosFiscales(List<Renglon> renglones, OcExtraida r)
    {
        string? folio = null;
        string? serie = null;
        string? cliente = null;

        // Each field keeps the first match found from the top of the document down; later rows
        // never overwrite it.
        foreach (var rg in renglones)
        {
            string texto = rg.Texto;

            if (r.NumeroOC is null)
            {
                var m = _reNumeroOc.Match(texto);
                if (m.Success) r.NumeroOC = m.Groups[1].Value.Trim();
            }
            if (folio is null)
            {
                var m = _reFolio.Match(texto);
                if (m.Success) folio = m.Groups[1].Value.Trim();
            }
            if (serie is null)
            {
                var m = _reSerie.Match(texto);
                if (m.Success) serie = m.Groups[1].Value.Trim();
            }
            if (cliente is null)
            {
                var m = _reCliente.Match(texto);
                if (m.Success) cliente = m.Groups[1].Value.Trim();
            }

            if (r.Periodo is null)
            {
                // Only words starting left of x = 300 are searched, so hyphenated number pairs
                // further right in the row are not taken as the period.
                string izquierda = string.Join(" ", rg.Palabras
                    .Where(p => p.X < 300d).OrderBy(p => p.X).Select(p => p.Texto));
                var m = _reRangoPeriodo.Match(izquierda);
                if (m.Success) r.Periodo = m.Value.Trim();
            }

            if (r.Requisicion is null)
            {
                var m = _reRequisicion.Match(texto);
                if (m.Success) r.Requisicion = m.Groups[1].Value.Trim();
            }
            if (r.Requisicion is null)
            {
                var m = _reRequirente.Match(texto);
                // Uppercased here, unlike the _reRequisicion match, which is kept as written.
                if (m.Success) r.Requisicion = m.Groups[1].Value.ToUpperInvariant();
            }

            if (r.FechaTexto is null)
            {
                var m = _reFecha.Match(texto);
                if (m.Success)
                {
                    r.FechaTexto = m.Groups[1].Value;
                    // English formats, month first, are used only when the row itself begins with
                    // "DATE"; a "FECHA" row or a row with other text first is read day first.
                    r.Fecha = AtInterpretarFecha(r.FechaTexto,
                        texto.TrimStart().StartsWith("DATE", StringComparison.OrdinalIgnoreCase));
                }
            }

            // Runs on every row and collects all distinct valid tax IDs. The three groups are
            // joined without separators, so "ABC-123456-XY9" is stored as "ABC123456XY9", and it
            // is added only if its EsValido() result reports EsValido.
            foreach (Match m in _reRfcTexto.Matches(texto.ToUpperInvariant()))
            {
                string rfc = string.Concat(m.Groups[1].Value, m.Groups[2].Value, m.Groups[3].Value);
                if (!r.Rfcs.Contains(rfc) && rfc.EsValido().EsValido)
                    r.Rfcs.Add(rfc);
            }

            if (r.NombreCliente is null)
            {
                string izquierda = string.Join(" ", rg.Palabras
                    .Where(p => p.X < 300d).OrderBy(p => p.X).Select(p => p.Texto)).Trim();
                // A left-side text of at least 6 characters with a company suffix such as "S.A."
                // or "S. DE R.L." and no colon, so labelled rows like "Dirección: ..." are
                // skipped; the first such row wins and is cut to 70 characters.
                if (izquierda.Length >= 6 && _reNombreEmpresa.IsMatch(izquierda) && !izquierda.Contains(':'))
                    r.NombreCliente = izquierda.Length > 70 ? izquierda[..70] : izquierda;
            }
        }

        // Fallback order number built from series and folio, e.g. SERIE "A" and FOLIO "12345" give
        // "A12345"; a folio alone is used as is.
        if (r.NumeroOC == null && !string.IsNullOrEmpty(folio))
            r.NumeroOC = string.IsNullOrEmpty(serie) ? folio : serie + folio;
        // The labelled customer is used only when no company-suffix row was found in the scan.
        if (r.NombreCliente == null && !string.IsNullOrEmpty(cliente))
            r.NombreCliente = cliente.Length > 70 ? cliente[..70] : cliente;
    }

    /// <summary>Fecha con mes en texto ("12-MAR-2025") o numérica, en formato español o inglés.</summary>
    private static DateTime? AtInterpretarFecha(string s, bool ingles)
    {
        // Handles dates with the month as text, e.g. "12-MAR-2025" gives day 12, "MAR" gives 3,
        // year 2025; "5/ago/24" gives 5 August 2024.
        var m = Regex.Match(s, @"^(\d{1,2})[-/ .]+([A-Za-zÁÉÍÓÚáéíóú]+)\.?[-/ .]+(\d{2,4})$",
            RegexOptions.None, AtExpReg);
        if (m.Success)
        {
            string mes = m.Groups[2].Value.Length >= 3 ? m.Groups[2].Value[..3] : m.Groups[2].Value;
            // An unknown month word gives null rather than falling through to the numeric formats.
            if (!_mesesFecha.TryGetValue(mes, out int numMes)) return null;
            int dia = int.Parse(m.Groups[1].Value, CultureInfo.InvariantCulture);
            int anio = int.Parse(m.Groups[3].Value, CultureInfo.InvariantCulture);
            // Two-digit years are always placed in the 2000s.
            if (anio < 100) anio += 2000;
            try
            {
                // Impossible dates such as 31 February throw here and become null.
                return new DateTime(anio, numMes, dia);
            }
            catch (ArgumentOutOfRangeException)
            {
                return null;
            }
        }

        // Example: "03/04/2025" is 3 April in the Spanish set and 4 March in the English set.
        string[] formatos = ingles
            ? ["MM/dd/yyyy", "M/d/yyyy", "MM-dd-yyyy"]
            : ["dd/MM/yyyy", "d/M/yyyy", "dd-MM-yyyy"];
        if (!DateTime.TryParseExact(s, formatos, CultureInfo.InvariantCulture, DateTimeStyles.None, out var f))
            return null;
        return f;
    }

    // -------------------------------------------------------------------
    // Líneas de detalle
    // -------------------------------------------------------------------

    /// <summary>
    /// Reparte las palabras de cada renglón en columnas con ANCLAS de coordenada:
    /// cada palabra cae en la última columna cuyo borde izquierdo (con tolerancia)
    /// queda a su izquierda.
    /// </summary>
    private static void AtExtraerLineas(List<Renglon> renglones, OcExtraida r)
    {
        int idxEncabezado = -1;
        var anclas = new SortedDictionary<double, Columna>();
        List<double> cortes = new();
        Dictionary<Columna, List<string>> porCol = new();

        // Anchors are visited in ascending X, so the last one at or left of the word wins; 3 units
        // of slack let a word that starts just before its header still count. Example with anchors
        // at 40, 90 and 300: a word at x = 298 passes 297 and falls in the column anchored at 300.
        Columna ColumnaDe(double x)
        {
            Columna col = Columna.Item;
            foreach (double corte in cortes)
                if (x >= corte - 3d)
                    col = anclas[corte];
            return col;
        }

        string TextoColumna(Columna c) =>
            porCol.TryGetValue(c, out var lista) ? string.Join(" ", lista).Trim() : "";

        // Only the first row that qualifies as a header is used; rows above it are never read as
        // detail lines.
        for (int i = 0; i < renglones.Count && idxEncabezado < 0; i++)
        {
            var enc = AtDetectarEncabezados(renglones[i]);
            if (enc != null)
            {
                idxEncabezado = i;
                anclas = enc;
            }
        }

        if (idxEncabezado < 0)
        {
            r.Observaciones.Add("No se encontró el renglón de encabezados de las líneas.");
            return;
        }

        // The keys of a SortedDictionary come out in ascending X, which is the order ColumnaDe
        // relies on.
        cortes = anclas.Keys.ToList();
        OcLinea? ultima = null;
        double yUltima = 0d;
        string? pendiente = null;

        for (int h = idxEncabezado + 1; h < renglones.Count; h++)
        {
            var rg = renglones[h];
            // The first subtotal row, or a row starting with TOTAL, ends detail reading and hands
            // its index to AtBuscarTotales. If no such row exists, totals stay empty and
            // AtCalcularCuadre reports the missing subtotal.
            if (Regex.IsMatch(rg.Texto.ToUpperInvariant(), @"\bSUB\s*-?\s*TOTAL\b|^TOTAL\b",
                    RegexOptions.None, AtExpReg))
            {
                AtBuscarTotales(renglones, h, r);
                break;
            }

            // Rebuilt for every row; TextoColumna reads this variable, so it must be replaced
            // before any column text is read.
            porCol = new Dictionary<Columna, List<string>>();
            foreach (var p in rg.Palabras.OrderBy(p => p.X))
            {
                var col = ColumnaDe(p.X);
                if (!porCol.TryGetValue(col, out var lista))
                    porCol[col] = lista = new List<string>();
                lista.Add(p.Texto);
            }

            // La moneda a veces queda pegada al final de la descripción.
            if (porCol.TryGetValue(Columna.Descripcion, out var desc) && desc.Count > 1
                && _reMonedaSola.IsMatch(desc[^1])
                && (!porCol.TryGetValue(Columna.Moneda, out var mon) || mon.Count == 0))
            {
                // Example: a description column holding "CABLE UTP MXN" with an empty currency
                // column becomes description "CABLE UTP" and currency "MXN".
                porCol[Columna.Moneda] = new List<string> { desc[^1] };
                desc.RemoveAt(desc.Count - 1);
            }

            decimal? importe = AtDecimal(TextoColumna(Columna.Importe));
            decimal? precio = AtDecimal(TextoColumna(Columna.Precio));
            // When the quantity column is not a bare number, a quantity written with its unit,
            // e.g. "2 EA", still gives 2.
            decimal? cantidad = AtDecimal(TextoColumna(Columna.Cantidad))
                                ?? AtCantidadUnidad(TextoColumna(Columna.Cantidad));
            string descr = TextoColumna(Columna.Descripcion);

            // A row counts as an order line only with an amount, a description, and either a price
            // or a quantity.
            if (importe.HasValue && (precio.HasValue || cantidad.HasValue) && descr.Length > 0)
            {
                if (r.Lineas.Count >= AtMaxLineas)
                {
                    r.Observaciones.Add($"Se leyeron solo las primeras {AtMaxLineas} líneas de la OC.");
                    break;
                }

                var linea = new OcLinea
                {
                    Linea = r.Lineas.Count + 1,
                    CodigoCliente = AtNullSiVacio(TextoColumna(Columna.Item)),
                };
                // Description-only rows seen before this line (pendiente) are placed in front of
                // its own description.
                linea.Descripcion = string.IsNullOrEmpty(pendiente) ? descr : (pendiente + " " + descr).Trim();
                linea.Moneda = AtNullSiVacio(TextoColumna(Columna.Moneda));
                linea.Cantidad = cantidad ?? 1;
                // A missing price is derived from the amount, e.g. amount 100 with quantity 3
                // gives 33.3333; with no quantity, the quantity becomes 1 and the price equals the
                // amount.
                linea.PrecioUnitario = precio ?? (cantidad is > 0
                    ? Math.Round(importe.Value / cantidad.Value, 4) : importe.Value);
                linea.Importe = importe.Value;
                ultima = linea;

                if (!cantidad.HasValue)
                    r.Observaciones.Add($"Línea {ultima.Linea}: sin cantidad legible, se tomó 1.");

                r.Lineas.Add(ultima);
                yUltima = rg.Y;
                pendiente = null;
                continue;
            }

            bool sinNumeros = !importe.HasValue && !precio.HasValue && !cantidad.HasValue;
            // A description-only row within 15 units below the last accepted line is taken as its
            // wrapped continuation; yUltima moves with it, so several wrapped rows chain on.
            if (ultima != null && descr.Length > 0 && sinNumeros && Math.Abs(yUltima - rg.Y) < 15d)
            {
                ultima.Descripcion = (ultima.Descripcion + " " + descr).Trim();
                yUltima = rg.Y;
            }
            else if (descr.Length > 0 && sinNumeros)
            {
                // A text-only row that is not a continuation waits in pendiente for the next line
                // that has figures.
                pendiente = string.IsNullOrEmpty(pendiente) ? descr : pendiente + " " + descr;
            }
            else if (importe.HasValue || precio.HasValue)
            {
                // Rows that have a price or amount but no description, or too few figures, are
                // reported rather than dropped silently.
                r.Observaciones.Add("Renglón no interpretado: '" + AtTruncar(rg.Texto, 60) + "'.");
            }
        }

        foreach (var linea in r.Lineas)
            if (linea.Descripcion.Length > 350)
                linea.Descripcion = linea.Descripcion[..350];

        // The order's currency is the first non-empty line currency, or null if no line has one.
        r.Moneda = r.Lineas.Select(l => l.Moneda).FirstOrDefault(m => !string.IsNullOrEmpty(m));
    }

    /// <summary>
    /// Devuelve las anclas (X → columna) si el renglón es el de encabezados:
    /// debe traer al menos Descripción, Cantidad e Importe.
    /// </summary>
    private static SortedDictionary<double, Columna>? AtDetectarEncabezados(Renglon rg)
    {
        var anclas = new SortedDictionary<double, Columna>();
        bool hayDescripcion = false;
        bool hayCantidad = false;
        bool hayImporte = false;

        foreach (var p in rg.Palabras.OrderBy(p => p.X))
        {
            // Trailing colons and dots are dropped, so "Cant." and "PRECIO:" match their keys.
            string palabra = p.Texto.Trim().TrimEnd(':', '.').ToUpperInvariant();
            // Each column is anchored once, at its leftmost word. For "UNIT PRICE", "UNIT" anchors
            // Precio and "PRICE" is then skipped.
            if (_encabezados.TryGetValue(palabra, out var col) && !anclas.ContainsValue(col))
            {
                anclas[p.X] = col;
                hayDescripcion |= col == Columna.Descripcion;
                hayCantidad |= col == Columna.Cantidad;
                hayImporte |= col == Columna.Importe;
            }
        }

        // Rows missing any of the three required columns return null and the caller moves on to
        // the next row.
        if (!(hayDescripcion & hayCantidad & hayImporte))
            return null;
        return anclas;
    }

    // -------------------------------------------------------------------
    // Total / IVA / cuadre
    // -------------------------------------------------------------------

    /// <summary>
    /// Busca el renglón de Total / IVA / Subtotal y los deduce.
    /// El IVA se identifica por ser el único porcentaje mexicano válido (0%, 8%, 16%).
    /// </summary>
    private static void AtBuscarTotales(List<Renglon> renglones, int desde, OcExtraida r)
    {
        // Looks at the starting row and at most 11 rows after it. For each field, the first value
        // found is kept.
        for (int i = desde; i < renglones.Count && i < desde + 12; i++)
        {
            string texto = renglones[i].Texto;
            string upper = texto.ToUpperInvariant();
            decimal? valor = AtUltimoNumero(renglones[i]);

            // Tested before the plain TOTAL check, so subtotal rows never set Total.
            if (Regex.IsMatch(upper, @"SUB\s*-?\s*TOTAL", RegexOptions.None, AtExpReg))
            {
                r.Subtotal ??= valor;
            }
            else if (Regex.IsMatch(upper, @"DESCUENTO|DISCOUNT", RegexOptions.None, AtExpReg))
            {
                r.Descuento ??= valor;
            }
            else if (Regex.IsMatch(upper, @"\bI\.?\s*V\.?\s*A\b|\bVAT\b|\bTAX\b", RegexOptions.None, AtExpReg))
            {
                r.Iva ??= valor;
                var m = _reIvaPorcentaje.Match(texto);
                if (m.Success && decimal.TryParse(m.Groups[1].Value,
                        NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign,
                        CultureInfo.InvariantCulture, out decimal pct))
                    r.IvaPorcentaje ??= pct;
            }
            else if (Regex.IsMatch(upper, @"\bTOTAL\b", RegexOptions.None, AtExpReg)
                     && !Regex.IsMatch(upper, @"TOTAL\s+(?:DE\s+)?(?:PIEZAS|PARTIDAS|ARTICULOS|LINEAS|ITEMS)",
                         RegexOptions.None, AtExpReg))
            {
                r.Total ??= valor;
            }
        }

        decimal neto = r.Subtotal.GetValueOrDefault() - r.Descuento.GetValueOrDefault();
        // A rate printed in the IVA row always wins; inference runs only when an IVA amount exists
        // without a printed rate.
        if (r.IvaPorcentaje.HasValue || !r.Iva.HasValue) return;
        decimal iva = r.Iva.GetValueOrDefault();
        if (!(neto > 0m)) return;

        // Example: subtotal 1,000 with no discount and IVA 160 give 16.00, which matches 16. A
        // rate more than 0.02 points away from 0, 8 and 16 leaves IvaPorcentaje null, and
        // AtCalcularCuadre then reports it.
        decimal tasa = Math.Round(iva / neto * 100m, 2);
        decimal[] validas = [0m, 8m, 16m];
        foreach (decimal valida in validas)
        {
            if (Math.Abs(tasa - valida) <= 0.02m)
            {
                r.IvaPorcentaje = valida;
                return;
            }
        }
    }

    /// <summary>
    /// Última palabra numérica del renglón: indistintamente la cantidad o el importe.
    /// </summary>
    private static decimal? AtUltimoNumero(Renglon rg)
    {
        // Despite the name, holds every word of the row in left-to-right order; the loop below
        // keeps only the rightmost one that parses.
        var numericas = rg.Palabras
            .OrderBy(p => p.X)
            .Select(p => p.Texto)
            .ToList();
        for (int i = numericas.Count - 1; i >= 0; i--)
        {
            var n = AtDecimal(numericas[i]);
            if (n.HasValue && !numericas[i].EndsWith("%")) return n;
        }
        return null;
    }

    private static void AtCalcularCuadre(OcExtraida r)
    {
        // With no lines the result is marked as not balancing and no totals are checked.
        if (r.Lineas.Count == 0)
        {
            r.Observaciones.Add("No se extrajo ninguna línea de la OC.");
            r.Cuadra = false;
            return;
        }

        bool cuadra = true;
        foreach (var linea in r.Lineas)
        {
            // Tolerance is two cents after rounding the product, e.g. 3 × 33.3333 = 99.9999,
            // rounded to 100.00, matches an amount of 100.00.
            linea.Cuadra = Math.Abs(Math.Round(linea.Cantidad * linea.PrecioUnitario, 2) - linea.Importe) <= 0.02m;
            if (!linea.Cuadra)
            {
                cuadra = false;
                r.Observaciones.Add(
                    $"Línea {linea.Linea}: cantidad × precio = {linea.Cantidad * linea.PrecioUnitario:N2}, importe {linea.Importe:N2}.");
            }
        }

        decimal suma = r.Lineas.Sum(l => l.Importe);
        if (r.Subtotal is decimal subtotal)
        {
            if (Math.Abs(suma - subtotal) > 0.05m)
            {
                cuadra = false;
                r.Observaciones.Add($"La suma de las líneas ({suma:N2}) no coincide con el subtotal ({subtotal:N2}).");
            }
        }
        else
        {
            // A missing subtotal marks the order as not balancing, even when every line matches.
            cuadra = false;
            r.Observaciones.Add("No se encontró el subtotal en el PDF.");
        }

        // Net falls back to the sum of the lines when no subtotal was read, then subtracts any
        // discount.
        decimal neto = r.Subtotal.GetValueOrDefault(suma) - r.Descuento.GetValueOrDefault();

        if (r.Iva is decimal iva && r.IvaPorcentaje is decimal pct)
        {
            // Example: net 1,000 at 16% expects 160.00; an IVA more than five cents away fails.
            decimal esperado = Math.Round(neto * pct / 100m, 2);
            if (Math.Abs(esperado - iva) > 0.05m)
            {
                cuadra = false;
                r.Observaciones.Add($"IVA {iva:N2} no corresponde al {pct:0.##}% (se esperaba {esperado:N2}).");
            }
        }

        // A positive IVA whose rate could not be identified also fails the check.
        if (r.Iva is decimal ivaSinTasa && ivaSinTasa > 0m && !r.IvaPorcentaje.HasValue && neto > 0m)
        {
            cuadra = false;
            r.Observaciones.Add($"IVA {ivaSinTasa:N2} sobre {neto:N2} no corresponde a una tasa válida.");
        }

        if (r.Total is decimal total)
        {
            // Total must equal net plus IVA within five cents, e.g. 1,000 + 160 = 1,160.00; a
            // missing IVA counts as zero.
            decimal calculado = neto + r.Iva.GetValueOrDefault();
            if (Math.Abs(calculado - total) > 0.05m)
            {
                cuadra = false;
                r.Observaciones.Add($"Subtotal + IVA = {calculado:N2}, pero el total es {total:N2}.");
            }
        }

        if (r.NumeroOC == null)
            r.Observaciones.Add("No se encontró el número de OC.");

        r.Cuadra = cuadra;
    }

    /// <summary>
    /// Extrae los datos fiscales desde la lectura estructurada de Claude
    /// (solo si fallara el método normal).
    /// </summary>
    public static OcExtraida? DesdeJsonIa(string raw)
    {
        // Only the text from the first "{" to the last "}" is parsed, so prose around the JSON is
        // tolerated.
        int ini = raw.IndexOf('{');
        int fin = raw.LastIndexOf('}');
        if (ini < 0 || fin <= ini) return null;

        try
        {
            using var doc = JsonDocument.Parse(raw[ini..(fin + 1)]);
            var root = doc.RootElement;
            // A reading without a "lineas" array is rejected outright.
            if (!root.TryGetProperty("lineas", out var arrLineas) ||
                arrLineas.ValueKind != JsonValueKind.Array)
                return null;

            var r = new OcExtraida
            {
                NumeroOC       = AtTexto(root,  "numeroOC", 25),
                Requisicion    = AtTexto(root,  "requisicion", 25),
                FechaTexto     = AtTexto(root,  "fechaTexto", 10),
                NombreCliente  = AtTexto(root,  "cliente", 70),
                Moneda         = AtTexto(root,  "moneda", 5),
                Periodo        = AtTexto(root,  "periodo", 20),
                Subtotal       = AtDecimal(root, "subtotal"),
                Descuento      = AtDecimal(root, "descuento"),
                IvaPorcentaje  = AtDecimal(root, "ivaPorcentaje"),
                Iva            = AtDecimal(root, "iva"),
                Total          = AtDecimal(root, "total"),
            };

            // Fecha is filled only when fechaTexto is exactly yyyy-MM-dd; the 10-character cap on
            // fechaTexto fits that format.
            if (r.FechaTexto is { } fraw &&
                DateTime.TryParseExact(fraw, "yyyy-MM-dd",
                    CultureInfo.InvariantCulture, DateTimeStyles.None, out var fParse))
                r.Fecha = fParse;

            // RFC del comprador y del proveedor (al cuadro de empresa del buzón).
            if (root.TryGetProperty("rfcs", out var rfcs) && rfcs.ValueKind == JsonValueKind.Array)
                foreach (var q in rfcs.EnumerateArray().Take(10))
                {
                    string raw0 = q.ValueKind == JsonValueKind.String ? q.GetString() ?? "" : "";
                    // Spaces, hyphens and other separators are stripped before the length check of
                    // 12 or 13 characters and the EsValido check; at most 10 entries are read.
                    string val = Regex.Replace(raw0, @"[^A-Za-z0-9ÑñÁÉÍÓÚÜáéíóúü&]", "",
                        RegexOptions.None, AtExpReg).ToUpperInvariant();
                    if (val.Length is 12 or 13 && !r.Rfcs.Contains(val) && val.EsValido().EsValido)
                        r.Rfcs.Add(val);
                }

            foreach (var e in arrLineas.EnumerateArray())
            {
                if (r.Lineas.Count >= AtMaxLineas) break;
                string? descr   = AtTexto(e, "descripcion", 350);
                decimal? cantidad  = AtDecimal(e, "cantidad");
                decimal? precio    = AtDecimal(e, "precio");
                decimal? importe   = AtDecimal(e, "importe");
                // Items without a description or an amount are skipped without a note, and
                // numbering continues from the lines actually kept.
                if (descr is null || importe is null) continue;

                r.Lineas.Add(new OcLinea
                {
                    Linea          = r.Lineas.Count + 1,
                    CodigoCliente  = AtTexto(e, "codigoCliente", 25),
                    Descripcion    = descr,
                    Moneda         = r.Moneda,
                    Cantidad       = cantidad ?? 1,
                    PrecioUnitario = precio ?? (cantidad is > 0
                        ? Math.Round(importe.Value / cantidad.Value, 4) : importe.Value),
                    Importe        = importe.Value,
                });
            }

            // An empty result returns null, which, like a JSON error, signals that the reading
            // could not be used.
            if (r.Lineas.Count == 0) return null;
            AtCompletarPeriodo(r);
            AtCalcularCuadre(r);
            return r;
        }
        catch (JsonException)
        {
            return null;
        }
    }

    /// <summary>
    /// Si la descripción de una línea no trae el periodo, se le agrega el de la OC
    /// (con el año de la fecha de la OC cuando el periodo no lo indica).
    /// </summary>
    private static void AtCompletarPeriodo(OcExtraida r)
    {
        if (string.IsNullOrWhiteSpace(r.Periodo)) return;

        string per = r.Periodo.Trim();
        // The year of the order date is appended unless the period is exactly four digits.
        // Example: period "01-15" and date in 2025 give "01-15 2025".
        if (r.Fecha.HasValue && !Regex.IsMatch(per, @"^\d{4}$", RegexOptions.None, AtExpReg))
            per = per + " " + r.Fecha.Value.Year.ToString(CultureInfo.InvariantCulture);

        // Only descriptions without a hyphenated number pair get the period, and only those are
        // uppercased, e.g. "Servicio" becomes "SERVICIO 01-15 2025".
        foreach (var linea in r.Lineas)
            if (!Regex.IsMatch(linea.Descripcion, @"\b\d{2}\s*-\s*\d{2}\b", RegexOptions.None, AtExpReg))
                linea.Descripcion = (linea.Descripcion + " " + per).ToUpperInvariant();
    }

    // -------------------------------------------------------------------
    // Utilidades
    // -------------------------------------------------------------------

    /// <summary>
    /// Convierte un texto numérico a decimal. Exige que sea SÓLO un número (permite +/-):
    /// con números pegados ("4,38050.00") .NET sumaba dígitos repetidos y mostraba $129,632.
    /// </summary>
    internal static decimal? AtDecimal(string? s)
    {
        if (string.IsNullOrWhiteSpace(s)) return null;
        // Inner spaces are removed first, so "1 250.00" is read as 1250.00.
        var limpio = s.Replace(" ", "").Trim();
        if (limpio.Length == 0) return null;
        if (limpio == "$") return null;
        // Only an optional sign, digits and an optional decimal part pass; anything else, such as
        // "16%", gives null.
        if (!_reSoloNumero.IsMatch(limpio)) return null;
        limpio = limpio.Replace("$", "").Replace(",", "").TrimEnd('.');
        return decimal.TryParse(limpio,
            NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign,
            CultureInfo.InvariantCulture, out var v) ? v : null;
    }

    /// <summary>Cantidad escrita junto con su unidad de medida, p.ej. "2 EA".</summary>
    private static decimal? AtCantidadUnidad(string s)
    {
        if (string.IsNullOrWhiteSpace(s)) return null;
        // Takes the number just before a 1 to 4 letter unit at the end of the text, e.g. "0.25
        // KGS" gives 0.25.
        var m = _reAbrevUnidad.Match(s.Trim());
        return m.Success ? AtDecimal(m.Groups[1].Value) : null;
    }

    private static string? AtNullSiVacio(string s) =>
        string.IsNullOrWhiteSpace(s) ? null : s.Trim();

    private static string AtTruncar(string s, int n) =>
        s.Length <= n ? s : s[..n] + "...";

    /// <summary>
    /// Returns null for a missing key, a non-string value, or blank text; otherwise trims it,
    /// collapses inner whitespace to single spaces and cuts it to max characters.
    /// </summary>
    internal static string? AtTexto(JsonElement e, string k, int max)
    {
        if (!e.TryGetProperty(k, out var v) || v.ValueKind != JsonValueKind.String) return null;
        string s = (v.GetString() ?? "").Trim();
        if (s.Length == 0) return null;
        s = Regex.Replace(s, @"\s+", " ", RegexOptions.None, AtExpReg);
        return s.Length > max ? s[..max] : s;
    }

    /// <summary>
    /// Accepts a JSON number or a numeric string, the latter checked by the same bare-number rule
    /// as AtDecimal(string); anything else gives null.
    /// </summary>
    internal static decimal? AtDecimal(JsonElement e, string k)
    {
        if (!e.TryGetProperty(k, out var v)) return null;
        if (v.ValueKind == JsonValueKind.Number && v.TryGetDecimal(out var d))
            return d;
        return v.ValueKind == JsonValueKind.String
            ? AtDecimal(v.GetString() ?? "") : null;
    }
}
