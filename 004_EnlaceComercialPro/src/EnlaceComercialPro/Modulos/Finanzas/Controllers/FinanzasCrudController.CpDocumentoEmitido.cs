/*
 * Produces the CFDI 4.0 XML for one issued document, plus the template tokens for its issuer and
 * receiver, from stored records. The document row is read first, and its ids then drive the
 * lookups of issuer, receiver, currency, payment terms, line items and line taxes, all on one
 * connection. The XML is written as text: the header attributes, then the line items with their
 * taxes, then the tax totals grouped by tax and rate, and, once stamped, the stamp complement. For
 * a stamped document the text is then parsed again, and candidate dates are checked against the
 * stored seal so that the signed Fecha can replace the stored one.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading.Tasks;
using System.Xml.Linq;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    [Authorize(Policy = "Interno")]
    [RequiresPermission("ConsultarEstado.*", RolesAdicionales = "Finanzas")]
    [RequiresModule("MOD_FINANZAS", "MOD_FINANCIERO")]
    public partial class FinanzasController : Controller
    {
        /// <summary>
        /// Arma el XML CFDI 4.0 del documento emitido (con el complemento de timbre
        /// cuando ya tiene UUID) y los tokens de plantilla del emisor y receptor.
        /// Sin UUID solo se arma si se permite el borrador.
        /// </summary>
        [NonAction]
        public async Task<(string? TagsPlantilla, Dictionary<string, string> TagOrdenada)> ObtenerTagsDesdeDocumentoAsync(long documentId, bool permitirBorrador)
        {
            var tags = new Dictionary<string, string>();
            // Every lookup below shares this one connection, which is opened with a three-second
            // connect timeout.
            await using var cn = EnlaceSuite.Shared.Db.Dine(_connectionString, connectTimeoutSeconds: 3);

            var doc = await ObtenerDocumentoEmitidoAsync(cn, documentId);
            // A missing document yields a null XML and an empty token dictionary.
            if (doc == null) return (null, tags);

            long id = Convert.ToInt64(doc.Id);
            string uuid = (string)doc.Uuid ?? "";
            bool timbrado = !string.IsNullOrWhiteSpace(uuid);
            // A document with no UUID is a draft and is only built when the caller allows drafts.
            if (!timbrado && !permitirBorrador)
                return (null, tags);

            CultureInfo ci = CultureInfo.InvariantCulture;
            long emisorId = Convert.ToInt64(doc.EmisorId);
            long receptorId = Convert.ToInt64(doc.ReceptorId);
            var emisor = await ObtenerEmisorAsync(cn, emisorId);
            var receptor = await ObtenerReceptorAsync(cn, receptorId);

            string regimenEmisor = (string)emisor?.RegimenFiscal ?? "";
            string regimenReceptor = (string)receptor?.RegimenFiscal ?? "";
            // When the receiver's regime text has no clave, the fixed fallback "616" is used. The
            // issuer's regime gets the same fallback further down.
            string claveRegimenReceptor = ClaveRegimenFiscal(regimenReceptor);
            if (string.IsNullOrEmpty(claveRegimenReceptor))
                claveRegimenReceptor = "616";

            // Token values are XML-escaped because they are pasted into XML templates. A missing
            // receiver gives empty strings instead of failing.
            tags["__REGIMEN_EMISOR__"] = EscaparXml(regimenEmisor);
            tags["__REGIMEN_RECEPTOR__"] = EscaparXml(regimenReceptor);
            tags["__RECEPTOR_CALLE__"] = EscaparXml((string)receptor?.Calle ?? "");
            tags["__RECEPTOR_NO_EXTERIOR__"] = EscaparXml((string)receptor?.NumeroExterior ?? "");
            tags["__RECEPTOR_NO_INTERIOR__"] = EscaparXml((string)receptor?.NumeroInterior ?? "");
            tags["__RECEPTOR_COLONIA__"] = EscaparXml((string)receptor?.Colonia ?? "");
            tags["__RECEPTOR_MUNICIPIO__"] = EscaparXml((string)receptor?.Municipio ?? "");
            tags["__RECEPTOR_ESTADO__"] = EscaparXml((string)receptor?.Estado ?? "");
            tags["__RECEPTOR_CP__"] = EscaparXml((string)receptor?.CodigoPostal ?? "");
            tags["__RECEPTOR_PAIS__"] = EscaparXml((string)receptor?.Pais ?? "");

            // The reference and issuer token helpers add their entries to the same dictionary that
            // is returned.
            await AgregarTokensReferenciaAsync(cn, id, tags);
            await AgregarTokensEmisorAsync(cn, id, (long)Convert.ToInt64(doc.EmisorId), tags, s => EscaparXml(s));

            int monedaId = Convert.ToInt32(doc.MonedaId);
            object condiciones = doc.CondicionesPago;
            // A currency with no clave falls back to "MXN", and missing payment terms fall back to
            // an empty string, which leaves out the CondicionesDePago attribute.
            string moneda = await ObtenerClaveMonedaAsync(cn, monedaId) ?? "MXN";
            string condicionesPago = await ObtenerCondicionesPagoAsync(cn, condiciones) ?? "";
            var conceptos = (await ObtenerConceptosAsync(cn, id)).ToList();
            var impuestos = (await ObtenerImpuestosConceptosAsync(cn, id)).ToList();

            string claveRegimenEmisor = ClaveRegimenFiscal(regimenEmisor);
            if (string.IsNullOrEmpty(claveRegimenEmisor))
                claveRegimenEmisor = "616";
            // The stored LugarExpedicion wins. The issuer's postal code is used only when it is
            // empty.
            string lugarExpedicion = string.IsNullOrEmpty((string)doc.LugarExpedicion)
                ? (string)(emisor?.CodigoPostal ?? "")
                : (string)doc.LugarExpedicion;

            string noCertificado = (string)emisor?.NoCertificado ?? "";
            string certificado = (string)doc.Certificado ?? "";
            // The certificate number is taken from the embedded certificate only for stamped
            // documents whose issuer has none stored. Each pair of hex digits in the serial
            // becomes one character, so the serial "3330" gives "30". Any parse failure leaves the
            // number empty.
            if (timbrado && string.IsNullOrEmpty(noCertificado) && !string.IsNullOrEmpty(certificado))
            {
                try
                {
                    var cert = new X509Certificate2(Convert.FromBase64String(certificado));
                    var serie = new StringBuilder();
                    for (int pos = 0; pos < cert.SerialNumber.Length; pos += 2)
                        serie.Append((char)Convert.ToInt32(cert.SerialNumber.Substring(pos, 2), 16));
                    noCertificado = serie.ToString();
                }
                catch
                {
                }
            }

            // Cadena original del timbre: ||Version|UUID|FechaTimbrado|RfcProvCertif|...
            string rfcProvCertif = "";
            // A stamp string "||1.1|U|F|R|..." splits into "", "", "1.1", "U", "F", "R", so index
            // 4 is the stamping date and index 5 is the certifying provider's RFC.
            string[] partesTimbre = ((string)doc.CadenaOriginalTimbre ?? "").Split('|', StringSplitOptions.None);
            if (partesTimbre.Length >= 6)
                rfcProvCertif = partesTimbre[5];
            // Without a stamping date in the string, the stored FechaTimbrado is used, with its
            // space turned into "T".
            string fechaTimbrado = partesTimbre.Length < 5 || string.IsNullOrWhiteSpace(partesTimbre[4])
                ? ((string)doc.FechaTimbrado ?? "").Replace(' ', 'T')
                : partesTimbre[4];

            // The XML is built by concatenation, so the attribute order is fixed here, and every
            // text value goes through EscaparXml.
            var xml = new StringBuilder();
            xml.Append("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
            xml.Append("<cfdi:Comprobante xmlns:cfdi=\"http://www.sat.gob.mx/cfd/4\" xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xsi:schemaLocation=\"http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd\"");
            xml.Append($" Version=\"4.0\" Serie=\"{EscaparXml((string)doc.Serie)}\" Folio=\"{EscaparXml((string)doc.Folio)}\" Fecha=\"{EscaparXml((string)doc.Fecha)}\"");
            // Sello, NoCertificado and Certificado appear only once the document is stamped.
            if (timbrado)
                xml.Append($" Sello=\"{EscaparXml((string)doc.Sello)}\"");
            xml.Append($" FormaPago=\"{EscaparXml((string)doc.FormaPago)}\"");
            if (timbrado)
                xml.Append($" NoCertificado=\"{EscaparXml(noCertificado)}\" Certificado=\"{EscaparXml(certificado)}\"");
            if (!string.IsNullOrEmpty(condicionesPago))
                xml.Append($" CondicionesDePago=\"{EscaparXml(condicionesPago)}\"");
            // TipoCambio keeps six decimals only when it has a fraction: 17.5 gives "17.500000",
            // while 1 gives "1".
            xml.Append($" SubTotal=\"{Fmt(Dec(doc.SubTotal), 2)}\" Descuento=\"{Fmt(Dec(doc.Descuento), 2)}\" Moneda=\"{EscaparXml(moneda)}\" TipoCambio=\"{(Dec(doc.TipoCambio) != decimal.Truncate(Dec(doc.TipoCambio)) ? Fmt(Dec(doc.TipoCambio), 6) : ((long)Dec(doc.TipoCambio)).ToString(ci))}\" Total=\"{Fmt(Dec(doc.Total), 2)}\" TipoDeComprobante=\"{EscaparXml((string)doc.TipoDeComprobante)}\" Exportacion=\"01\" MetodoPago=\"{EscaparXml((string)doc.MetodoPago)}\" LugarExpedicion=\"{EscaparXml(lugarExpedicion)}\">");
            xml.Append($"<cfdi:Emisor Rfc=\"{EscaparXml((string)(emisor?.Rfc ?? ""))}\" Nombre=\"{EscaparXml((string)(emisor?.Nombre ?? ""))}\" RegimenFiscal=\"{EscaparXml(claveRegimenEmisor)}\" />");
            // DomicilioFiscalReceptor is filled with the receiver's postal code.
            xml.Append($"<cfdi:Receptor Rfc=\"{EscaparXml((string)(receptor?.Rfc ?? ""))}\" Nombre=\"{EscaparXml((string)(receptor?.Nombre ?? ""))}\" DomicilioFiscalReceptor=\"{EscaparXml((string)(receptor?.CodigoPostal ?? ""))}\" RegimenFiscalReceptor=\"{EscaparXml(claveRegimenReceptor)}\" UsoCFDI=\"{EscaparXml((string)doc.UsoCfdi)}\" />");

            xml.Append("<cfdi:Conceptos>");
            foreach (var concepto in conceptos)
            {
                decimal cantidad = Dec(concepto.Cantidad);
                decimal valorUnitario = Dec(concepto.ValorUnitario);
                decimal factorDescuento = Dec(concepto.FactorDescuento);
                decimal importe, descuento;
                // With a discount factor, the amount is recomputed and rounded. For example, 3 ×
                // 10.555 = 31.665 rounds to 31.66, and a factor of 0.1 gives a discount of 3.166.
                // Without a factor, the stored line Total is used and the discount is zero.
                if (factorDescuento != 0m)
                {
                    importe = Math.Round(valorUnitario * cantidad, 2);
                    descuento = Math.Round(importe * factorDescuento, 3);
                }
                else
                {
                    importe = Dec(concepto.Total);
                    descuento = 0m;
                }

                xml.Append($"<cfdi:Concepto ClaveProdServ=\"{EscaparXml((string)concepto.ClaveProdServ)}\" NoIdentificacion=\"{EscaparXml((string)concepto.NoIdentificacion)}\" Cantidad=\"{Fmt(cantidad, 4)}\" ClaveUnidad=\"{EscaparXml((string)concepto.ClaveUnidad)}\" Unidad=\"{EscaparXml((string)concepto.Unidad)}\" Descripcion=\"{EscaparXml((string)concepto.Descripcion)}\" ValorUnitario=\"{Fmt(valorUnitario, 2)}\" Importe=\"{Fmt(importe, 3)}\" Descuento=\"{Fmt(descuento, 3)}\">");

                // Each line's taxes are matched by ConceptoId and ordered by tax clave, then by
                // rate, so that the output order is stable.
                var impuestosConcepto = impuestos
                    .Where(t => Convert.ToInt64(t.ConceptoId) == Convert.ToInt64(concepto.ConceptoId))
                    .OrderBy(t => ClaveImpuesto((string)t.Impuesto))
                    .ThenBy(t => Dec(t.TasaOCuota))
                    .ToList();
                // A line with no taxes gets no Impuestos element at all.
                if (impuestosConcepto.Count > 0)
                {
                    xml.Append("<cfdi:Impuestos><cfdi:Traslados>");
                    foreach (var impuesto in impuestosConcepto)
                    {
                        xml.Append($"<cfdi:Traslado Base=\"{Fmt(Dec(impuesto.Base), 3)}\" Impuesto=\"{ClaveImpuesto((string)impuesto.Impuesto)}\" TipoFactor=\"{EscaparXml((string)impuesto.TipoFactor)}\" TasaOCuota=\"{Fmt(Dec(impuesto.TasaOCuota), 6)}\" Importe=\"{Fmt(Dec(impuesto.Importe), 2)}\" />");
                    }
                    xml.Append("</cfdi:Traslados></cfdi:Impuestos>");
                }
                xml.Append("</cfdi:Concepto>");
            }
            xml.Append("</cfdi:Conceptos>");

            // The header total leaves out "Exento" rows, and so do the grouped Traslado elements
            // below.
            decimal totalTrasladados = impuestos
                .Where(t => (string)t.TipoFactor != "Exento")
                .Sum(t => Dec(t.Importe));
            xml.Append($"<cfdi:Impuestos TotalImpuestosTrasladados=\"{Fmt(totalTrasladados, 2)}\"><cfdi:Traslados>");
            // Rows with the same tax clave, factor type and rate are merged into one Traslado, with their bases
            // and amounts summed and rounded to two decimals.
            foreach (var grupo in impuestos
                .Where(t => (string)t.TipoFactor != "Exento")
                .GroupBy(t => new { Imp = ClaveImpuesto((string)t.Impuesto), Factor = (string)t.TipoFactor, Tasa = Dec(t.TasaOCuota) })
                .OrderBy(g => g.Key.Imp)
                .ThenBy(g => g.Key.Tasa))
            {
                xml.Append($"<cfdi:Traslado Base=\"{Fmt(grupo.Sum(t => Dec(t.Base)), 2)}\" Impuesto=\"{grupo.Key.Imp}\" TipoFactor=\"{EscaparXml(grupo.Key.Factor)}\" TasaOCuota=\"{Fmt(grupo.Key.Tasa, 6)}\" Importe=\"{Fmt(grupo.Sum(t => Dec(t.Importe)), 2)}\" />");
            }
            xml.Append("</cfdi:Traslados></cfdi:Impuestos>");

            // The stamp complement reuses the seal as SelloCFD, together with the stamping date
            // and provider RFC parsed above.
            if (timbrado)
            {
                xml.Append("<cfdi:Complemento>");
                xml.Append($"<tfd:TimbreFiscalDigital xmlns:tfd=\"http://www.sat.gob.mx/TimbreFiscalDigital\" Version=\"1.1\" SelloSAT=\"{EscaparXml((string)doc.SelloSat)}\" NoCertificadoSAT=\"{EscaparXml((string)doc.NoCertificadoSat)}\" UUID=\"{EscaparXml(uuid)}\" FechaTimbrado=\"{EscaparXml(fechaTimbrado)}\" SelloCFD=\"{EscaparXml((string)doc.Sello)}\" RfcProvCertif=\"{EscaparXml(rfcProvCertif)}\" />");
                xml.Append("</cfdi:Complemento>");
            }
            xml.Append("</cfdi:Comprobante>");
            string resultado = xml.ToString();

            // Si la fecha guardada ya no corresponde al sello, se busca la fecha con la que se firmó.
            if (timbrado && !string.IsNullOrEmpty(certificado) && !string.IsNullOrEmpty((string)doc.Sello))
            {
                try
                {
                    // The finished text is parsed again so that SelloValidoConFecha can test the
                    // seal against the comprobante with different Fecha values.
                    XElement? comprobante = XDocument.Parse(resultado).Root;
                    XNamespace cfdiNs = XNamespace.Get("http://www.sat.gob.mx/cfd/4");
                    var certificadoX509 = new X509Certificate2(Convert.FromBase64String(certificado));
                    using (RSA? rsaPub = certificadoX509.GetRSAPublicKey())
                    {
                        byte[] selloBytes = Convert.FromBase64String((string)doc.Sello);
                        string fechaDoc = (string)doc.Fecha;
                        // The candidates are tried in order: the stored date, then the stored date
                        // cut to the minute, then times around the stamping date. The first one
                        // that validates wins.
                        string? fechaValida = SelloValidoConFecha(fechaDoc, comprobante, cfdiNs, rsaPub, selloBytes) ? fechaDoc : null;
                        // A stored "…T10:15:42" is tried as "…T10:15:00".
                        if (fechaValida == null && fechaDoc.Length >= 16
                            && SelloValidoConFecha(fechaDoc.Substring(0, 16) + ":00", comprobante, cfdiNs, rsaPub, selloBytes))
                        {
                            fechaValida = fechaDoc.Substring(0, 16) + ":00";
                        }
                        // The search alternates one second before and one second after the
                        // stamping date, out to 120 seconds, which means at most 240 seal checks.
                        if (fechaValida == null && DateTime.TryParse(fechaTimbrado, ci, DateTimeStyles.None, out DateTime baseFecha))
                        {
                            for (int segundos = 1; segundos <= 120 && fechaValida == null; segundos++)
                            {
                                string antes = baseFecha.AddSeconds(-segundos).ToString("yyyy-MM-ddTHH:mm:ss", ci);
                                if (SelloValidoConFecha(antes, comprobante, cfdiNs, rsaPub, selloBytes))
                                {
                                    fechaValida = antes;
                                    break;
                                }
                                string despues = baseFecha.AddSeconds(segundos).ToString("yyyy-MM-ddTHH:mm:ss", ci);
                                if (SelloValidoConFecha(despues, comprobante, cfdiNs, rsaPub, selloBytes))
                                {
                                    fechaValida = despues;
                                    break;
                                }
                            }
                        }
                        // Only the " Fecha=\"…\"" attribute matches this pattern, and
                        // FechaTimbrado does not, because the name must be followed directly by =.
                        // If the certificate, the seal or the parse fails, the catch leaves the
                        // XML unchanged.
                        if (fechaValida != null && fechaValida != fechaDoc)
                            resultado = resultado.Replace(" Fecha=\"" + fechaDoc + "\"", " Fecha=\"" + fechaValida + "\"");
                    }
                }
                catch
                {
                }
            }

            // The tokens are returned whether or not the date was replaced.
            return (resultado, tags);

            // Numbers are written in fixed-point form with the invariant culture, so the decimal
            // separator is always a dot.
            string Fmt(decimal valor, int decimales) => valor.ToString("F" + decimales, ci);

            // Null or DBNull database values count as zero, which lets missing amounts pass
            // through the arithmetic above.
            decimal Dec(object? valor) => valor == null || valor is DBNull ? 0m : Convert.ToDecimal(valor, ci);
        }
    }
}
