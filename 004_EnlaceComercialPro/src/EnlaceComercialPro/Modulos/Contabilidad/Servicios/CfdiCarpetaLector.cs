/*
 * Turns an already loaded invoice XML document into a flat CfdiCarpeta record plus a result code,
 * using only LINQ to XML. Leer finds the Comprobante root under the version 4 or version 3
 * namespace. It then requires Emisor, Receptor and a stamp element under Complemento, and checks
 * that the stamp UUID is a GUID before reading anything else. Amounts come from the root's Total
 * or, for payment vouchers, from the sum of the payment complement's Monto attributes. The class
 * keeps no state beyond its namespace constants, so each call stands alone.
 */
using System.Xml.Linq;

namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;

/// <summary>
/// Lee los datos de un .xml CFDI sin pasar por el motor SAT:
/// extrae lo que se muestra en la grilla de la pestaña Carpeta:
/// folio fiscal, tipo, emisor, receptor, monto, moneda y las fechas de emisión y
/// de timbrado (timbre SAT).
/// </summary>
public static class CfdiCarpetaLector
{
    private static readonly XNamespace CfdiV4 =
        "http://www.sat.gob.mx/cfd/4";

    private static readonly XNamespace CfdiV3 =
        "http://www.sat.gob.mx/cfd/3";

    private static readonly XNamespace TimbreNs =
        "http://www.sat.gob.mx/TimbreFiscalDigital";

    /// <summary>
    /// Intenta leer el CFDI. Devuelve ErrorXml si el XML no es un CFDI timbrado
    /// válido y DeOtraEmpresa si el receptor no es la empresa del RFC indicado. Sin
    /// acoplarse al dominio: la capa llamante construye su registro a partir de
    /// estos datos.
    /// </summary>
    public static (LecturaCfdiCarpeta Resultado, CfdiCarpeta? Cfdi) Leer(
        XDocument doc, string rfcEmpresa)
    {
        // doc.Element looks only at the document's root element, so the root itself must be
        // Comprobante in one of the two namespaces.
        var root = doc.Element(CfdiV4 + "Comprobante")
                   ?? doc.Element(CfdiV3 + "Comprobante");
        if (root is null) return (LecturaCfdiCarpeta.ErrorXml, null);

        // Version is read with either capitalization and defaults to 4.0 when absent, even under
        // the version 3 namespace.
        var version = root.Attribute("Version")?.Value
                      ?? root.Attribute("version")?.Value
                      ?? "4.0";

        // Child elements are looked up in the root's own namespace, so a version 3 root expects
        // version 3 children.
        var ns = root.Name.Namespace;
        var emisorEl = root.Element(ns + "Emisor");
        var receptorEl = root.Element(ns + "Receptor");
        var complementoEl = root.Element(ns + "Complemento")
                            ?.Element(TimbreNs + "TimbreFiscalDigital");
        if (complementoEl is null || emisorEl is null || receptorEl is null)
            return (LecturaCfdiCarpeta.ErrorXml, null);

        // The UUID is trimmed and uppercased before GUID validation, so lowercase or padded values
        // still pass and are stored normalized.
        var uuid = complementoEl.Attribute("UUID")?.Value?.Trim().ToUpperInvariant();
        if (string.IsNullOrWhiteSpace(uuid) || !Guid.TryParse(uuid, out _))
            return (LecturaCfdiCarpeta.ErrorXml, null);

        // A missing Rfc becomes an empty string; the receptor value is normalized, while
        // rfcEmpresa is compared ordinally exactly as passed.
        var rfcReceptorXml = (receptorEl.Attribute("Rfc")?.Value ?? "").Trim().ToUpperInvariant();
        if (!string.Equals(rfcReceptorXml, rfcEmpresa, StringComparison.Ordinal))
            return (LecturaCfdiCarpeta.DeOtraEmpresa, null);

        var rfcEmisorXml = (emisorEl.Attribute("Rfc")?.Value ?? "").Trim().ToUpperInvariant();
        var razon = emisorEl.Attribute("Nombre")?.Value ?? "";
        var tipoOrig = root.Attribute("TipoDeComprobante")?.Value?.ToUpper() ?? "I";
        // Types not matched below, including an absent attribute defaulted to I, keep I.
        var tipoRegistro = "I";
        if (string.Equals(tipoOrig, "E", StringComparison.Ordinal))
        {
            tipoRegistro = "E";
        }
        else if (string.Equals(tipoOrig, "P", StringComparison.Ordinal))
        {
            tipoRegistro = "P";
        }
        else if (string.Equals(tipoOrig, "N", StringComparison.Ordinal))
        {
            tipoRegistro = "N";
        }

        decimal total = 0;
        decimal subTotal = 0;
        decimal descuento = 0;
        if (string.Equals(tipoOrig, "P", StringComparison.Ordinal))
        {
            // Pagos: no hay Total a nivel Comprobante; se suma el Monto de cada
            // Pago del complemento (versión 1.0 o 2.0).
            XNamespace ns11 =
                "http://www.sat.gob.mx/Pagos";
            XNamespace ns20 =
                "http://www.sat.gob.mx/Pagos20";

            // Both payment namespaces are scanned with Descendants, so every Pago at any depth
            // adds to the total, and a failed parse adds zero. Example: Monto values 100.50 and
            // 49.50 give a Total of 150.00.
            foreach (var pago in root.Descendants(ns20 + "Pago"))
            {
                decimal.TryParse(
                    pago.Attribute("Monto")?.Value ?? "0",
                    System.Globalization.NumberStyles.Any,
                    System.Globalization.CultureInfo.InvariantCulture, out var p);
                total += p;
            }

            foreach (var pago in root.Descendants(ns11 + "Pago"))
            {
                decimal.TryParse(
                    pago.Attribute("Monto")?.Value ?? "0",
                    System.Globalization.NumberStyles.Any,
                    System.Globalization.CultureInfo.InvariantCulture, out var p);
                total += p;
            }
        }
        else
        {
            // Los demás tipos traen Total a nivel Comprobante.
            decimal.TryParse(root.Attribute("Total")?.Value ?? "0",
                System.Globalization.NumberStyles.Any,
                System.Globalization.CultureInfo.InvariantCulture, out total);
        }

        // SubTotal and Descuento are read for every type; a missing or unparsable attribute leaves
        // them at zero, because TryParse writes zero on failure.
        decimal.TryParse(root.Attribute("SubTotal")?.Value ?? "0",
            System.Globalization.NumberStyles.Any,
            System.Globalization.CultureInfo.InvariantCulture, out subTotal);
        decimal.TryParse(root.Attribute("Descuento")?.Value ?? "0",
            System.Globalization.NumberStyles.Any,
            System.Globalization.CultureInfo.InvariantCulture, out descuento);

        // Both dates stay as raw attribute strings, and a missing Moneda defaults to MXN.
        var cfdi = new CfdiCarpeta(
            Uuid: uuid,
            TipoComprobante: tipoRegistro,
            RfcEmisor: rfcEmisorXml,
            RfcReceptor: rfcReceptorXml,
            RazonSocial: razon,
            FechaEmision: root.Attribute("Fecha")?.Value ?? "",
            FechaTimbrado: complementoEl.Attribute("FechaTimbrado")?.Value ?? "",
            Total: total,
            SubTotal: subTotal,
            Descuento: descuento,
            Version: version,
            Serie: root.Attribute("Serie")?.Value ?? "",
            Folio: root.Attribute("Folio")?.Value ?? "",
            Moneda: root.Attribute("Moneda")?.Value ?? "MXN");

        return (LecturaCfdiCarpeta.Ok, cfdi);
    }
}
