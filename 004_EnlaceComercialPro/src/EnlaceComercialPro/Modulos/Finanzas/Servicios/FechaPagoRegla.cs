/*
 * Decides the payment date for a receipt and rejects future dates. Interpretar prefers the typed
 * date and searches the PDF text only when none was typed. EsFutura then compares calendar days
 * only.
 */
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios;

/// <summary>
/// Reglas de la fecha del comprobante de pago: en qué día se hizo el pago. Pura, para
/// probarla sin navegador ni PDF.
/// </summary>
public static class FechaPagoRegla
{
    public const string MensajeFutura =
        "La fecha de pago no puede ser posterior a hoy: el comprobante se sube cuando el pago ya se hizo.";

    /// <summary>
    /// La fecha escrita a mano gana; si no la hay, se toma la "Fecha del pago" que trae
    /// el texto del PDF.
    /// </summary>
    public static DateTime? Interpretar(string? escrita, string? delPdf)
    {
        if (!string.IsNullOrWhiteSpace(escrita))
            return DateTime.TryParse(escrita, out var d) ? d : null;

        if (string.IsNullOrWhiteSpace(delPdf))
            return null;

        var pdf = Regex.Match(delPdf,
            @"Fecha\s+del\s+pago:?\s*(\d{1,2})/(\d{2}|\d{4})/(\d{4}|\d{2})");
        if (!pdf.Success)
            return null;

        // Two-digit years get a 20 prefix and the parts are rebuilt year first, so "Fecha del
        // pago: 5/03/24" becomes "2024/03/5" before parsing.
        var anio = pdf.Groups[3].Value.Length == 2 ? "20" + pdf.Groups[3].Value : pdf.Groups[3].Value;
        return DateTime.TryParse($"{anio}/{pdf.Groups[2].Value}/{pdf.Groups[1].Value}", out var dePdf)
            ? dePdf
            : null;
    }

    /// <summary>
    /// Un pago no puede ser posterior a hoy: el comprobante se sube cuando el pago ya se hizo.
    /// </summary>
    public static bool EsFutura(DateTime? fecha, DateTime hoy)
        => fecha.HasValue && fecha.Value.Date > hoy.Date;
}
