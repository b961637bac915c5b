/*
 * Reads an uploaded workbook into product rows and returns the rows, the name of the sheet used,
 * and up to 30 ignored column headers that carry data. It first scans up to 24 sheets using their
 * header rows and maps headers through ImportExcelCeldas.AliasColumnas. It returns from the first
 * sheet that maps a name or key column and has at least one row with a name or key. If no sheet
 * qualifies, it rereads the same sheets without headers and collects distinct names from column B.
 * Both paths throw ArgumentException when there are more than MaxFilas rows.
 */
using System.Text.RegularExpressions;
using MiniExcelLibs;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static class ImportExcelLector
{
    /// <summary>
    /// The header path applies this cap to each sheet, and the column B path applies it to the
    /// total of names gathered from all sheets.
    /// </summary>
    public const int MaxFilas = 10000;

    public static async Task<(List<ImportRow> filas, string hoja, List<string> advertencias)> LeerAsync(Stream stream)
    {
        // El libro se copia a memoria para poder releerlo por cada hoja.
        using var acotado = new MemoryStream();
        await stream.CopyToAsync(acotado);
        acotado.Position = 0;

        // Only the first 24 sheets are considered, in workbook order, and the column B fallback
        // reuses this same list.
        var hojas = MiniExcel.GetSheetNames(acotado).Take(24).ToList();
        foreach (var h in hojas)
        {
            // The stream is rewound before each read because the previous read left its position
            // elsewhere.
            acotado.Position = 0;
            // Taking MaxFilas + 1 rows is enough to detect an oversized sheet without loading all
            // of it.
            var dicts = acotado.Query(useHeaderRow: true, sheetName: h).Cast<IDictionary<string, object>>().Take(MaxFilas + 1).ToList();
            if (dicts.Count > MaxFilas) throw new ArgumentException($"La hoja tiene más de {MaxFilas} filas");
            if (dicts.Count == 0) continue;
            var mapa = new Dictionary<string, string>();
            // Only the first row's keys are used as headers, and when two headers alias the same
            // field the first one wins.
            foreach (var k in dicts[0].Keys)
                if (ImportExcelCeldas.AliasColumnas.TryGetValue(k.Trim(), out var c) && !mapa.ContainsValue(c)) mapa[k] = c;
            if (!mapa.ContainsValue("ProductName"))
            {
                // Sin columna de nombre: se toma como nombre la columna de servicio si trae algún valor.
                var colServ = mapa.FirstOrDefault(m => m.Value == "/Excluded/ServiceFlag").Key;
                if (colServ != null && dicts.Any(d => d.TryGetValue(colServ, out var v) && v != null && v.ToString()!.Trim() != ""))
                    mapa[colServ] = "ProductName";
            }
            if (!mapa.ContainsValue("ProductName") && !mapa.ContainsValue("ProductKey")) continue;
            // Each row is re-keyed by field name, with null where a mapped header is absent from
            // that row, and rows with neither a name nor a key are dropped.
            var conDatos = dicts
                .Select(d => mapa.ToDictionary(m => m.Value, m => d.TryGetValue(m.Key, out var v) ? v : null))
                .Where(d => !string.IsNullOrWhiteSpace(ImportExcelCeldas.GetStr(d, "ProductName"))
                         || !string.IsNullOrWhiteSpace(ImportExcelCeldas.GetStr(d, "ProductKey")))
                .ToList();
            if (conDatos.Count == 0) continue;
            // A header is reported as ignored only if it is unmapped, not blank, and has a
            // non-blank value in at least one row.
            var ignoradas = dicts[0].Keys.Where(k => !mapa.ContainsKey(k) && !string.IsNullOrWhiteSpace(k)
                    && dicts.Any(d => d.TryGetValue(k, out var v) && v != null && !string.IsNullOrWhiteSpace(v.ToString())))
                .Take(30).ToList();
            return (conDatos.Select(ImportExcelCeldas.FilaDe).ToList(), h, ignoradas);
        }
        // Sin alias reconocido: columna única B.
        var filasB = new List<ImportRow>();
        var vistos = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (var hn in hojas)
        {
            acotado.Position = 0;
            var enc = acotado.Query(useHeaderRow: false, sheetName: hn).Cast<IDictionary<string, object>>()
                .Take(MaxFilas + 1).ToList();
            // Without a header row, MiniExcel keys cells by column letter, so "B" is the second
            // column.
            var nombres = enc.Select(d => d.TryGetValue("B", out var v) && v != null ? v.ToString()!.Trim() : "")
                .Where(t => t.Length > 0).ToList();
            if (nombres.Count == 0) continue;
            // A sheet is skipped when every value is made only of digits, dots, commas or spaces,
            // for example "1,200.50".
            if (nombres.All(t => Regex.IsMatch(t, @"^[\d\.\,\s]+$", RegexOptions.IgnoreCase))) continue; // sólo números
            foreach (var n in nombres)
                if (!ExcluirB.Contains(n))
                {
                    // For example, "Tornillo   3/8" becomes "Tornillo 3/8". Duplicates are found
                    // case-insensitively after this collapsing, and names shorter than 2
                    // characters are skipped.
                    var nl = Regex.Replace(n, @"\s+", " ").Trim();
                    if (nl.Length < 2 || !vistos.Add(nl)) continue;
                    filasB.Add(new ImportRow { ProductName = nl });
                    // The check runs after adding, so the limit counts names across all sheets.
                    if (filasB.Count > MaxFilas) throw new ArgumentException($"La hoja tiene más de {MaxFilas} filas");
                }
        }
        // The fallback returns no ignored columns, and a fixed label takes the place of a real
        // sheet name.
        return (filasB, "(sin encabezado: columna B)", new List<string>());
    }
    // Textos de la columna B que nunca son productos.
    private static readonly HashSet<string> ExcluirB = new(StringComparer.OrdinalIgnoreCase)
    {
        "Sheet2","Sheet3","Sheet4","Sheet5","Setp1","Setp2","Setp3","Setp4",
        "Nombre","Name","Nombre Inventario","Name Inventory"
    };
}
