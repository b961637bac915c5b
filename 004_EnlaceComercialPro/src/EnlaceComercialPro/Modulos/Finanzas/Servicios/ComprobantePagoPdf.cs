/*
 * Reads bank payment receipts that arrive as PDF. It checks the header bytes, collapses the page
 * text's whitespace, then pulls amounts and labelled fields out of that text with regular
 * expressions. Limpiar belongs before Importes and Extraer, whose patterns expect single spaces
 * between words. Fields that are not found come back as empty strings, never null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios;

/// <summary>Datos extraídos del comprobante de pago.</summary>
public sealed record DatosComprobantePago(string Rfc, string Rastreo, string Cuenta, string Concepto, string FechaPago)
{
    /// <summary>
    /// A single shared empty result returned for blank text; because records are immutable, one
    /// instance serves every caller.
    /// </summary>
    public static readonly DatosComprobantePago Vacio = new DatosComprobantePago("", "", "", "", "");
}

/// <summary>
/// Extracción de datos del comprobante de pago bancario
/// para cruzarlo contra el contra-recibo.
/// </summary>
public static class ComprobantePagoPdf
{
    /// <summary>¿Los bytes del archivo son un PDF real? (cabecera %PDF-). La extensión no basta.</summary>
    public static bool EsPdf(ReadOnlySpan<byte> inicio)
        => inicio.Length >= 5 && inicio[0] == '%' && inicio[1] == 'P' && inicio[2] == 'D' && inicio[3] == 'F' && inicio[4] == '-';

    /// <summary>
    /// Null becomes empty, and newlines and tabs turn into single spaces so each label and its
    /// value end up on the same line.
    /// </summary>
    public static string Limpiar(string textoPagina) => Regex.Replace(textoPagina ?? "", @"\s+", " ");

    /// <summary>Cantidades marcadas <c>$ X.XX</c> en el comprobante.</summary>
    public static List<decimal> Importes(string textoLimpio)
        => Regex.Matches(textoLimpio, @"\$\s*([0-9][0-9,\.]*[0-9])", RegexOptions.IgnoreCase)
            .Cast<Match>()
            .Select(m => decimal.Parse(m.Groups[1].Value.Replace(",", "")))
            .Distinct()
            .ToList();

    /// <summary>
    /// Importes que se casan contra el PDF. Con <paramref name="montoManual"/>
    /// distinto de cero, ese monto va primero, sin repetir importes.
    /// </summary>
    public static List<decimal> ImportesACasar(List<decimal> importesPdf, decimal? montoManual)
    {
        var importes = importesPdf;
        // A null or zero manual amount leaves the extracted list as it is.
        if (montoManual.HasValue && montoManual.Value != 0m)
        {
            importes.Insert(0, montoManual.Value);
            // Distinct keeps the first occurrence, so the manual amount stays in front. Example:
            // PDF amounts [150.00, 20.00] with a manual 20.00 become [20.00, 150.00].
            importes = importes.Distinct().ToList();
        }

        return importes;
    }

    public static DatosComprobantePago Extraer(string textoLimpio)
    {
        // Blank or whitespace-only text returns the shared empty record without running any
        // pattern.
        if (string.IsNullOrWhiteSpace(textoLimpio))
            return DatosComprobantePago.Vacio;

        string rfc = Regex.Match(textoLimpio, @"RFC\s*:?\s*([A-ZÑ&]{3,4}[0-9]{6}[A-Z0-9]{3})", RegexOptions.IgnoreCase).Groups[1].Value;

        string rastreoClave = Regex.Replace(Regex.Match(textoLimpio, @"(Clave|Rastreo|Identificador|Folio|ID)\s*:?\s*([A-Z0-9]{8,24})", RegexOptions.IgnoreCase).Groups[2].Value, @"^Rastreo$", "");
        // Accepts three or four four-digit groups separated by spaces or 16–18 contiguous digits.
        // Removing spaces makes both forms come out as digits only.
        string cuentaBeneficio = Regex.Match(textoLimpio, @"Cuenta CLABE/Tarjeta\s+([0-9]{4} [0-9]{4} [0-9]{4}(?: [0-9]{4})?|[0-9]{16,18})", RegexOptions.IgnoreCase).Groups[1].Value.Replace(" ", "");
        // The lazy match stops at the first following label, so the concept is the text between
        // "Concepto" and the nearest Monto, Referencia, Importe, RFC or Banco.
        string concepto = Regex.Match(textoLimpio, @"Concepto\s+(.+?)\s+(?:Monto|Referencia|Importe|RFC|Banco)", RegexOptions.IgnoreCase).Groups[1].Value.Trim();
        // The date is kept as text, not parsed, so the caller receives the receipt's own format.
        string fechaPago = Regex.Match(textoLimpio, @"Fecha\s+([0-9]{2}/[0-9]{2}/[0-9]{4}|[0-9]{2}/[0-9]{2}/[0-9]{4} [0-9]{2}:[0-9]{2}:[0-9]{2})", RegexOptions.IgnoreCase).Groups[1].Value;

        // Groups[1].Value is empty whenever its pattern finds no match, so each missing field
        // becomes an empty string.
        return new DatosComprobantePago(rfc, rastreoClave, cuentaBeneficio, concepto, fechaPago);
    }
}
