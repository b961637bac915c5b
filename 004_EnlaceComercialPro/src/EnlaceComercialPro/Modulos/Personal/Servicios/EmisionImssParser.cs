/*
 * Reads a contribution-report workbook into one EmisionImss. Sheets are picked by name: the title
 * sheet supplies the employer registration and monthly period, and the two worker sheets become
 * per-NSS totals in Ema and Eba. LeerTitulo, LeerEma and LeerEba all write into the object that
 * Parse creates. Each worker reader first finds its header row with BuscarEncabezados, then
 * resolves every column by header text through Col. A sheet that is not present is skipped. A
 * worker sheet that is present but lacks its header row or any required column stops the parse
 * with InvalidDataException.
 */
using System.Data;
using System.Text;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using ExcelDataReader;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// Lee el reporte de ideSIC «Emisión IMSS» (.xls) y devuelve la información del periodo y,
/// por trabajador: los conceptos «Ema» (mensual) y «Eba» (bimestral).
/// </summary>
/// <remarks>
/// El archivo trae tres hojas: la del título (registro patronal y periodo), «Ema Consulta» y «Eba Consulta».
/// En las hojas de trabajadores la fila de encabezados (primera celda «NSS») está debajo de un bloque con los datos del patrón.</remarks>
public static partial class EmisionImssParser
{
    /// <summary>Límite de filas que se revisan en cada hoja.</summary>
    private const int HEADER_SCAN_ROWS = 20000;

    // ExcelDataReader necesita las páginas de códigos antiguas para leer .xls.
    static EmisionImssParser() => Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);

    /// <summary>Lee el flujo del archivo (.xls con códigos de página antiguos, o .xlsx).</summary>
    /// <exception cref="InvalidDataException">El archivo no es un reporte de ideSIC conocido.</exception>
    public static EmisionImss Parse(Stream stream, string nombreArchivo)
    {
        using var reader = ExcelReaderFactory.CreateReader(stream);
        // FilterRow keeps only rows whose Depth is below HEADER_SCAN_ROWS + 100, that is 20100, so
        // no reader below ever sees later rows. Header rows stay as ordinary data for
        // BuscarEncabezados to find.
        var libro = reader.AsDataSet(new ExcelDataSetConfiguration
        {
            ConfigureDataTable = _ => new ExcelDataTableConfiguration
                { FilterRow = rowReader => rowReader.Depth < HEADER_SCAN_ROWS + 100 },
        });

        var imss = new EmisionImss { Archivo = nombreArchivo };
        DataTable? hojaTitulo = null;
        DataTable? ema = null, eba = null;

        foreach (DataTable t in libro.Tables)
        {
            // Sheet names are split on whitespace, so «Ema Consulta» matches as two whole,
            // case-sensitive words. The title sheet is tested, ignoring case, only when a name is
            // neither worker sheet, and if several sheets match, the last one wins.
            var tokens = t.TableName.Trim().Split((char[]?)null, StringSplitOptions.RemoveEmptyEntries);
            if (tokens.Contains("Consulta") && tokens.Contains("Ema")) ema = t;
            else if (tokens.Contains("Consulta") && tokens.Contains("Eba")) eba = t;
            else if (t.TableName.Trim().Contains("EMISIÓN IMSS", StringComparison.OrdinalIgnoreCase)) hojaTitulo = t;
        }

        if (hojaTitulo is not null) LeerTitulo(hojaTitulo, imss);
        if (ema is not null) LeerEma(ema, imss);
        if (eba is not null) LeerEba(eba, imss);

        // A workbook that has only the title sheet still fails here, because that sheet adds no
        // workers.
        if (imss.Ema.Count == 0 && imss.Eba.Count == 0)
            throw new InvalidDataException("El archivo no contiene los conceptos Ema ni Eba de ideSIC.");
        return imss;
    }

    /// <summary>La hoja de título: registro patronal y periodo mensual, cada uno en la celda a la derecha de su etiqueta.</summary>
    private static void LeerTitulo(DataTable t, EmisionImss e)
    {
        // The last column is never scanned, so the value cell c + 1 always exists. A label that
        // repeats overwrites its earlier value, and a null value cell yields an empty string.
        for (var r = 0; r < t.Rows.Count; r++)
            for (var c = 0; c + 1 < t.Columns.Count; c++)
            {
                var celda = Texto(t.Rows[r][c]);
                if (celda.StartsWith("REGISTRO PATRONAL", StringComparison.OrdinalIgnoreCase)) e.RegistroPatronal = t.Rows[r][c + 1]?.ToString()?.Trim() ?? "";
                else if (celda.StartsWith("PERIODO MENSUAL", StringComparison.OrdinalIgnoreCase)) e.PeriodoMensual = t.Rows[r][c + 1]?.ToString()?.Trim() ?? "";
            }
    }

    /// <summary>Indice de la primera columna cuyo encabezado empieza con los fragmentos unidos por espacio;
    /// si ninguna, la primera cuyo encabezado contiene todos los fragmentos.</summary>
    private static int Col(object[] headers, params string[] fragmentos)
    {
        // Col makes two passes. The first is a prefix match, ignoring case, on the fragments
        // joined by one space. The fallback takes the first non-empty header that contains every
        // fragment, using a case-sensitive Contains. For example, "INVALIDEZ", "PATRONAL" first
        // looks for a header starting with «INVALIDEZ PATRONAL».
        var objetivo = string.Join(" ", fragmentos);
        for (var c = 0; c < headers.Length; c++)
            if (Texto(headers[c]).StartsWith(objetivo, StringComparison.OrdinalIgnoreCase)) return c;

        for (var c = 0; c < headers.Length; c++)
        {
            var encabezado = Texto(headers[c]);
            if (encabezado.Length > 0 && fragmentos.All(f => encabezado.Contains(f))) return c;
        }
        // Every column that LeerEma and LeerEba request is therefore mandatory.
        throw new InvalidDataException($"Falta la columna «{objetivo}» en el archivo de ideSIC.");
    }

    /// <summary>La fila de encabezados: su primera celda es «NSS». Devuelve los encabezados y la fila donde arrancan los datos.</summary>
    private static (object[] Headers, int Inicio) BuscarEncabezados(DataTable t)
    {
        // Only column 0 is tested, and data starts on the row after the header, so any block above
        // it is ignored.
        for (var r = 0; r < t.Rows.Count; r++)
            if (Texto(t.Rows[r][0]).StartsWith("NSS", StringComparison.OrdinalIgnoreCase)) return (t.Rows[r].ItemArray, r + 1);
        throw new InvalidDataException("No se encontró la fila de encabezados (NSS) en la hoja.");
    }

    /// <summary>Hoja «Ema Consulta»: un trabajador puede ocupar varias filas; se acumulan por NSS.</summary>
    private static void LeerEma(DataTable t, EmisionImss e)
    {
        var (headers, inicio) = BuscarEncabezados(t);
        var csNss = Col(headers, "NSS");
        var csNombre = Col(headers, "NOMBRE");
        var csDias = Col(headers, "DIAS");
        var csSdi = Col(headers, "SALARIO DIARIO");
        var csCesantia = Col(headers, "CUOTA FIJA");
        var csExcG = Col(headers, "EXCEDENTE G.M.");
        var csExcO = Col(headers, "EXCEDENTE O.");
        var csPrestPat = Col(headers, "PREST. DINERO PATRONAL");
        var csPrestObr = Col(headers, "PREST. DINERO OBRERO");
        var csGmPat = Col(headers, "GTOS. MED. PVDO", "PATRONAL");
        var csGmObr = Col(headers, "GTOS. MED. PVDO", "OBRERO");
        var csRt = Col(headers, "RIESGO TRAB.");
        var csInvPat = Col(headers, "INVALIDEZ", "PATRONAL");
        var csInvObr = Col(headers, "INVALIDEZ", "OBRERO");
        var csGps = Col(headers, "G.P.S.");
        var csTotal = Col(headers, "TOTAL");

        for (var r = inicio; r < t.Rows.Count; r++)
        {
            var fila = t.Rows[r];
            var nss = Texto(fila[csNss]);
            // Rows with an empty NSS are skipped rather than ending the loop, so gaps inside the
            // data do not cut it short.
            if (nss.Length == 0) continue;

            // A worker is created on its first row, and later rows with the same NSS add to it.
            // The name is overwritten each time, so the last row's name stays. For example, rows
            // with 15 and 16 days and salaries 300 and 320 give Dias 31 and Sdi 320.
            if (!e.Ema.TryGetValue(nss, out var tr)) e.Ema[nss] = tr = new TrabajadorEma { Nss = nss };
            tr.Nombre = Normalizar(fila[csNombre]?.ToString() ?? "");
            tr.Dias += Decimal(fila[csDias]);
            // Se queda el salario diario más alto de las filas del trabajador.
            tr.Sdi = Math.Max(tr.Sdi, Decimal(fila[csSdi]));
            tr.Cf += Decimal(fila[csCesantia]);
            // Patronal and obrero parts, and both surplus columns, are merged into one field, so
            // their split is not kept.
            tr.Exc += Decimal(fila[csExcG]) + Decimal(fila[csExcO]);
            tr.Pd += Decimal(fila[csPrestPat]) + Decimal(fila[csPrestObr]);
            tr.Gmp += Decimal(fila[csGmPat]) + Decimal(fila[csGmObr]);
            tr.Rt += Decimal(fila[csRt]);
            tr.Iv += Decimal(fila[csInvPat]) + Decimal(fila[csInvObr]);
            tr.Gps += Decimal(fila[csGps]);
            tr.Total += Decimal(fila[csTotal]);
        }
    }

    /// <summary>Hoja «Eba Consulta»: una fila por trabajador y bimestre.</summary>
    private static void LeerEba(DataTable t, EmisionImss e)
    {
        var (headers, inicio) = BuscarEncabezados(t);
        var csNss = Col(headers, "NSS");
        var csNombre = Col(headers, "NOMBRE");
        var csDias = Col(headers, "DIAS");
        var csSdi = Col(headers, "SALARIO DIARIO");
        var csRetiro = Col(headers, "RETIRO");
        var csCvPat = Col(headers, "CESANTIA Y VEJEZ", "PATRONAL");
        var csCvObr = Col(headers, "CESANTIA Y VEJEZ", "OBRERO");
        var csSubtotal = Col(headers, "SUBTOTAL RETIRO");
        var csAportPat = Col(headers, "AP. ESPECIAL PATRONAL");
        var csTipoDesc = Col(headers, "DESCUENTO S/ TIPO");
        var csValorDesc = Col(headers, "DESCUENTO S/ VALOR");
        var csCredito = Col(headers, "CREDITO");
        var csAmort = Col(headers, "AMORTIZACION");
        var csTotal = Col(headers, "TOTAL");

        for (var r = inicio; r < t.Rows.Count; r++)
        {
            var fila = t.Rows[r];
            var nss = Texto(fila[csNss]);
            if (nss.Length == 0) continue;

            // Rows accumulate per NSS exactly as in LeerEma: days and amounts are summed, the
            // highest daily salary is kept, and the last name stays.
            if (!e.Eba.TryGetValue(nss, out var tr)) e.Eba[nss] = tr = new TrabajadorEba { Nss = nss };
            tr.Nombre = Normalizar(fila[csNombre]?.ToString() ?? "");
            tr.Dias += Decimal(fila[csDias]);
            tr.Sdi = Math.Max(tr.Sdi, Decimal(fila[csSdi]));
            tr.Retiro += Decimal(fila[csRetiro]);
            tr.CyvPat += Decimal(fila[csCvPat]);
            tr.CyvObr += Decimal(fila[csCvObr]);
            tr.SubtotalRcv += Decimal(fila[csSubtotal]);
            tr.AportPat += Decimal(fila[csAportPat]);
            tr.Amortizacion += Decimal(fila[csAmort]);
            tr.Total += Decimal(fila[csTotal]);

            // Crédito con descuento: se guardan el crédito, el tipo y el valor del descuento.
            var credito = fila[csCredito]?.ToString()?.Trim() ?? "";
            // Only a credit value longer than one character that starts with «D», in any case,
            // records the credit with its discount type and value. Other rows leave these fields
            // alone, so the last qualifying row wins, and type and value stay as trimmed text.
            if (credito.Length > 1 && credito.StartsWith("D", StringComparison.OrdinalIgnoreCase))
            {
                tr.Credito = credito;
                tr.TipoDesc = fila[csTipoDesc]?.ToString()?.Trim() ?? "";
                tr.ValorDesc = fila[csValorDesc]?.ToString()?.Trim() ?? "";
            }
        }
    }
}
