/*
 * Rebuilds the XML text of a payment receipt by string concatenation from already-read header and
 * related-document values. Every text value passes through X and every number is formatted with
 * the invariant culture, so the output never depends on the server locale. Construir is the entry
 * point, while FechaIso, DatosCadenaTimbre and Codigo normalize read values beforehand. No state
 * is kept.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

/// <summary>
/// Re-genera el XML de un CFDI-4.0 de pago a partir de sus datos legibles, para comprobantes
/// importados en formatos de solo impresión (PDF/imagen). Helper PURO (sin estado ni I/O). El
/// <c>Sello</c> y el <c>TimbreFiscalDigital</c> se toman de los datos del comprobante importado.
/// </summary>
public static class RepXmlReconstruido
{
    /// <summary>
    /// Two fixed decimals with no group separators, e.g. 1234.5 becomes "1234.50".
    /// </summary>
    private static string Venc(decimal v) => v.ToString("F2", C);

    /// <summary>
    /// Escapes the characters that would break a double-quoted attribute; null or empty becomes "",
    /// so missing fields yield empty attributes instead of an exception.
    /// </summary>
    private static string X(string s) => string.IsNullOrEmpty(s)
        ? ""
        : s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("\"", "&quot;");

    /// <summary>
    /// Normalizes a read date to the "yyyy-MM-ddTHH:mm:ss" shape used in the XML; null, blank or
    /// unparseable input returns "".
    /// </summary>
    public static string FechaIso(string texto)
    {
        var t = (texto ?? "").Trim();
        if (t.Length == 0) return "";
        string[] formatos = { "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd", "dd/MM/yyyy", "d/M/yyyy" };
        // The T is replaced by a space so ISO input matches "yyyy-MM-dd HH:mm:ss"; date-only
        // patterns such as "dd/MM/yyyy" come out with time 00:00:00.
        var limpia = t.Replace("T", " ");
        // Exact patterns come first so slashed dates are read day-first; the general parse only
        // catches other shapes.
        return DateTime.TryParseExact(limpia, formatos, C, System.Globalization.DateTimeStyles.AllowWhiteSpaces, out var d)
               || DateTime.TryParse(limpia, C, System.Globalization.DateTimeStyles.AllowWhiteSpaces, out d)
            ? d.ToString("yyyy-MM-ddTHH:mm:ss", C)
            : "";
    }

    /// <summary>
    /// RfcProvCertif + sello emisor de la cadena original de un TFD
    /// (||version|UUID|FechaTimbrado|RfcProvCertif|selloCFD|noCertSAT||). Vacíos si la cadena no
    /// tiene ese formato.
    /// </summary>
    public static (string rfcProv, string selloCfd) DatosCadenaTimbre(string cadena)
    {
        var p = (cadena ?? "").Split('|');
        // The string starts with "||", so Split yields two empty entries first: p[2] is the
        // version, p[5] RfcProvCertif, p[6] selloCFD. Fewer than seven parts or a version other
        // than "1.1" gives both empty.
        return p.Length < 7 || p[2] != "1.1" ? ("", "") : (p[5].Trim(), p[6].Trim());
    }

    /// <summary>
    /// El CÓDIGO del item de un renglón que viene como "COD001 | Descripción": solo el código antes
    /// del separador; solo se parte en " | " exacto, así que códigos como COD-LG quedan completos.
    /// </summary>
    public static string Codigo(string texto)
    {
        var t = (texto ?? "").Trim();
        var iu = t.IndexOf(" | ", System.StringComparison.Ordinal);
        // With no separator the whole trimmed text is returned; "COD001 | Tornillo" gives
        // "COD001".
        return iu > 0 ? t[..iu].Trim() : t;
    }

    /// <summary>
    /// Arma el XML CFDI-4.0 de pago a partir de la carátula + documentos legibles. Tipo P fijo,
    /// UsoCFDI "CP01". NumOperacion se omite si está vacío. Devuelve null sin carátula, documentos o UUID.
    /// </summary>
    public static string Construir(RepCabecera c, IReadOnlyList<RepDocto> docs)
    {
        // Checked before any text is built, so callers get null rather than a partial document.
        if (c is null || docs is null || docs.Count == 0 || string.IsNullOrWhiteSpace(c.Uuid))
            return null;

        var sb = new StringBuilder();
        sb.Append("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
        sb.Append("<cfdi:Comprobante xmlns:cfdi=\"http://www.sat.gob.mx/cfd/4\" ");
        sb.Append("xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" ");
        // Sello is written here and again as SelloCFD in the stamp, so both attributes always
        // carry the same value.
        sb.Append($"Version=\"4.0\" Serie=\"{X(c.Serie)}\" Folio=\"{X(c.Folio)}\" Fecha=\"{X(c.Fecha)}\" Sello=\"{X(c.Sello)}\" NoCertificado=\"{X(c.NoCertificado)}\" Certificado=\"{X(c.Certificado)}\" ");
        sb.Append($"SubTotal=\"0\" Total=\"0\" Moneda=\"XXX\" TipoDeComprobante=\"P\" LugarExpedicion=\"{X(c.LugarExpedicion)}\">");

        sb.Append("<cfdi:Emisor ");
        sb.Append($"Rfc=\"{X(c.EmisorRfc)}\" Nombre=\"{X(c.EmisorNombre)}\" RegimenFiscal=\"{X(c.EmisorRegimen)}\"");
        sb.Append("/>");

        sb.Append("<cfdi:Receptor ");
        sb.Append($"Rfc=\"{X(c.ReceptorRfc)}\" Nombre=\"{X(c.ReceptorNombre)}\" DomicilioFiscalReceptor=\"{X(c.ReceptorCp)}\" RegimenFiscalReceptor=\"{X(c.ReceptorRegimen)}\" UsoCFDI=\"CP01\"");
        sb.Append("/>");

        sb.Append("<cfdi:Conceptos>");
        sb.Append("<cfdi:Concepto ClaveProdServ=\"84111506\" Cantidad=\"1\" ClaveUnidad=\"ACT\" Unidad=\"No aplica\" ");
        sb.Append("Descripcion=\"Pago\" ValorUnitario=\"0\" Importe=\"0\" ObjetoImp=\"01\"/>");
        sb.Append("</cfdi:Conceptos>");

        sb.Append("<cfdi:Complemento>");

        // Written as "1" for MXN or a rate of 0 or 1; otherwise up to six decimals without
        // trailing zeros, e.g. 17.25 gives "17.25".
        var tc = string.Equals(c.MonedaP, "MXN", StringComparison.OrdinalIgnoreCase)
                 || c.TipoCambioP == 0m || c.TipoCambioP == 1m
            ? "1"
            : c.TipoCambioP.ToString("0.######", C);

        sb.Append("<pago20:Pagos xmlns:pago20=\"http://www.sat.gob.mx/Pagos20\" Version=\"2.0\">");
        // Converts Monto with TipoCambioP, treating 0 as 1, then rounds to two decimals with
        // midpoint-to-even: Monto 100 at 17.25 gives "1725.00".
        sb.Append($"<pago20:Totales MontoTotalPagos=\"{Venc(Math.Round(c.Monto * (c.TipoCambioP == 0m ? 1m : c.TipoCambioP), 2))}\"/>");
        sb.Append("<pago20:Pago ");
        sb.Append($"FechaPago=\"{X(c.FechaPago)}\" FormaDePagoP=\"{X(c.FormaDePagoP)}\" MonedaP=\"{X(c.MonedaP)}\" TipoCambioP=\"{tc}\" Monto=\"{Venc(c.Monto)}\"");
        if (!string.IsNullOrWhiteSpace(c.NumOperacion)) sb.Append($" NumOperacion=\"{X(c.NumOperacion)}\"");
        sb.Append(">");

        foreach (var d in docs)
        {
            // Same rate rule as TipoCambioP above. Each record becomes one self-closing
            // DoctoRelacionado inside the single Pago, in list order.
            var eq = (d.EquivalenciaDR == 0m || d.EquivalenciaDR == 1m) ? "1" : d.EquivalenciaDR.ToString("0.######", C);
            sb.Append("<pago20:DoctoRelacionado ");
            sb.Append($"IdDocumento=\"{X(d.IdDocumento)}\" Serie=\"{X(d.Serie)}\" Folio=\"{X(d.Folio)}\" MonedaDR=\"{X(d.MonedaDR)}\" EquivalenciaDR=\"{eq}\" NumParcialidad=\"{d.NumParcialidad.ToString(C)}\" ImpSaldoAnt=\"{Venc(d.ImpSaldoAnt)}\" ImpPagado=\"{Venc(d.ImpPagado)}\" ImpSaldoInsoluto=\"{Venc(d.ImpSaldoInsoluto)}\" ObjetoImpDR=\"{X(d.ObjetoImpDR)}\"");
            sb.Append("/>");
        }

        sb.Append("</pago20:Pago></pago20:Pagos>");

        sb.Append("<tfd:TimbreFiscalDigital xmlns:tfd=\"http://www.sat.gob.mx/TimbreFiscalDigital\" Version=\"1.1\" ");
        sb.Append($"UUID=\"{X(c.Uuid)}\" FechaTimbrado=\"{X(c.FechaTimbrado)}\" RfcProvCertif=\"{X(c.RfcProvCertif)}\" SelloCFD=\"{X(c.Sello)}\" NoCertificadoSAT=\"{X(c.NoCertificadoSAT)}\" SelloSAT=\"{X(c.SelloSAT)}\"");
        sb.Append("/>");

        sb.Append("</cfdi:Complemento></cfdi:Comprobante>");

        return sb.ToString();
    }

    private static readonly System.Globalization.CultureInfo C = System.Globalization.CultureInfo.InvariantCulture;
}
