/*
 * Builds one self-contained HTML string for PDF conversion from a stamped payroll CFDI that is
 * already loaded as an XDocument. It also builds the matching PDF file name. Render reads the
 * comprobante root with its Emisor and Receptor, and, under Complemento, the Nomina complement and
 * the TimbreFiscalDigital. It then appends the header, employee, earnings, deductions, other
 * payments, totals and seal blocks to one StringBuilder, in page order. All lookups go through
 * small null-tolerant helpers, so a missing element or attribute shows as empty text, a zero
 * amount or a left-out section instead of a failed lookup. Both public methods keep no state and
 * can be called in any order.
 */
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

// ════════════════════════════════════════════════════════════════════════
// Representación impresa (HTML para PDF) del CFDI de nómina: emisor,
// receptor, datos del periodo, percepciones, deducciones, otros pagos,
// totales, QR de verificación SAT y sellos.
// ════════════════════════════════════════════════════════════════════════
public static class CfdiNominaRepresentacionImpresa
{
    // es-MX ⇒ cifras "25,000.00".
    private static readonly CultureInfo CulturaMx = new("es-MX");

    // Catálogos de descripción por clave.
    private static readonly Dictionary<string, string> CatalogoPago = new()
    {
        ["PUE"] = "Pago en una sola exhibición",
        ["601"] = "General de Ley Personas Morales",
        ["603"] = "Personas Morales con Fines no Lucrativos",
        ["605"] = "Sueldos y Salarios e Ingresos Asimilados a Salarios",
        ["606"] = "Arrendamiento",
        ["607"] = "Régimen de Enajenación o Adquisición de Bienes",
        ["608"] = "Demás ingresos",
        ["610"] = "Residentes en el Extranjero sin Establecimiento Permanente en México",
        ["611"] = "Ingresos por Dividendos (socios y accionistas)",
        ["612"] = "Personas Físicas con Actividades Empresariales y Profesionales",
        ["612+"] = "Personas Físicas con Actividades Empresariales y Profesionales"
    };

    /// <summary>
    /// Looked up by ConDescripcion for the employee's TipoRegimen. CatalogoPago above is the one
    /// used for PeriodicidadPago.
    /// </summary>
    private static readonly Dictionary<string, string> CatalogoRegimen = new()
    {
        ["601"] = "General de Ley Personas Morales",
        ["603"] = "Personas Morales con Fines no Lucrativos",
        ["605"] = "Sueldos y Salarios e Ingresos Asimilados",
        ["606"] = "Arrendamiento",
        ["607"] = "Régimen de Enajenación o Adquisición",
        ["608"] = "Demás ingresos",
        ["610"] = "Residentes en el Extranjero sin Estable. Permanente",
        ["611"] = "Ingresos por Dividendos",
        ["612"] = "Actividades Empresariales y Profesionales",
        ["614"] = "Ingresos por intereses",
        ["615"] = "Régimen de los ingresos por obtención de premios",
        ["616"] = "Sin obligaciones fiscales",
        ["612+"] = "Actividades Empresariales y Profesionales"
    };

    /// <summary>
    /// Every value taken from the XML passes through here before it goes into the markup. Null
    /// becomes an empty string, so a missing attribute writes nothing.
    /// </summary>
    private static string Html(string? s) => System.Net.WebUtility.HtmlEncode(s ?? "");

    /// <summary>
    /// Matches on the local name only, so elements are found whatever namespace they carry. A null
    /// parent gives null, so chained calls such as Hijo(Hijo(raiz, ...), ...) stay null instead of
    /// throwing.
    /// </summary>
    private static XElement? Hijo(XElement? p, string n) =>
        p?.Elements().FirstOrDefault(x => x.Name.LocalName == n);

    /// <summary>
    /// A null parent gives an empty sequence, so the table loops below produce no rows and their
    /// sections are left out.
    /// </summary>
    private static IEnumerable<XElement> Hijos(XElement? p, string n) =>
        p?.Elements().Where(x => x.Name.LocalName == n) ?? Enumerable.Empty<XElement>();

    /// <summary>
    /// Returns null when the element or the attribute is absent. Callers turn that null into "" or
    /// 0 through Html, Dec or `??`.
    /// </summary>
    private static string? Attr(XElement? x, string n) => x?.Attribute(n)?.Value;

    // Decimal invariante-cultura: atributos cantidad/monto siempre usan
    // punto decimal en el XML; CurrentCulture es-MX no lo garantiza al
    // hacer Parse directo.
    private static decimal Dec(XElement? x, string n) =>
        decimal.TryParse(Attr(x, n), NumberStyles.Number, CultureInfo.InvariantCulture, out var v) ? v : 0m;

    // Monto con separador de miles y dos decimales en es-MX.
    private static string Monto(decimal v) => v.ToString("N2", CulturaMx);

    // Fecha ISO a "yyyy-MM-dd HH:mm"; si no se interpreta, se devuelve tal cual.
    private static string FechaHora(string? iso)
    {
        // An unparseable value, such as "abc", comes back unchanged, and null comes back as "". A
        // value that carries a zone offset is converted to the server's local time by TryParse.
        if (!DateTime.TryParse(iso, CultureInfo.InvariantCulture, DateTimeStyles.None, out var d))
            return iso ?? "";
        // A date-only value still gets a time part, printed as "00:00".
        return d.ToString("yyyy-MM-dd HH:mm", CulturaMx);
    }

    /// <summary>
    /// A blank key gives "". A known key in CatalogoRegimen, such as "605", gives "605 — Sueldos y
    /// Salarios e Ingresos Asimilados". An unknown key is shown alone.
    /// </summary>
    private static string ConDescripcion(Dictionary<string, string> c, string? k) =>
        string.IsNullOrWhiteSpace(k) ? "" : (c.TryGetValue(k, out var l) ? $"{k} — {l}" : k);
    /// <summary>
    /// The markup is encoded first and the &lt;wbr&gt; tag is added afterwards, so the tag survives
    /// as a line-break hint after each pipe in the long cadena. Seals have no pipes and rely on the
    /// .sb word-break rule to wrap.
    /// </summary>
    private static string HtmlLargo(string? s) =>
        Html(s).Replace("|", "|<wbr>");

    // ════════════════════════════════════════════════════════════════════
    // Nombre de archivo PDF: NOM_<RFC receptor>_<fecha de pago>_<uuid[:8]>.pdf
    // ════════════════════════════════════════════════════════════════════
    public static string NombreArchivo(XDocument doc, string uuid)
    {
        // The `!` only silences the compiler. A missing root just flows as null through Hijo and
        // Attr, which gives empty parts.
        var raiz = doc.Root!;
        var rfc = Attr(Hijo(raiz, "Receptor"), "Rfc") ?? "";
        // The pay date is read from the Nomina complement under Complemento, not from the
        // comprobante's own Fecha.
        var fecha = Attr(Hijo(Hijo(raiz, "Complemento"), "Nomina"), "FechaPago") ?? "";
        // Only the first 8 characters of the UUID are kept. A shorter UUID is used whole.
        var corto = uuid.Length > 8 ? uuid.Substring(0, 8) : uuid;
        // SoloAlfanumerico keeps letters, digits and hyphens. A FechaPago written with hyphens
        // keeps them, and any colons or spaces are dropped, so the name stays valid as a file
        // name.
        return $"NOM_{SoloAlfanumerico(rfc)}_{SoloAlfanumerico(fecha)}_{SoloAlfanumerico(corto)}.pdf";
    }

    // ════════════════════════════════════════════════════════════════════
    // Render
    // ════════════════════════════════════════════════════════════════════
    public static string Render(XDocument doc, string uuid, string? logoUri = null)
    {
        var raiz = doc.Root!;
        // em and re are the comprobante's own Emisor and Receptor, which hold names and RFCs. e
        // and nr below are the payroll complement's Emisor and Receptor, which hold the employer
        // registration and the employee data.
        var em = Hijo(raiz, "Emisor");
        var re = Hijo(raiz, "Receptor");
        var o  = Hijo(raiz, "Complemento");
        var d  = Hijo(o,   "Nomina");
        // The Nomina complement and the stamp are both looked up directly under Complemento. If
        // Complemento is missing, d, p and every block that depends on them come out empty.
        var p  = Hijo(o,   "TimbreFiscalDigital");
        var e  = Hijo(d,   "Emisor");
        var nr = Hijo(d,   "Receptor");
        var pdsl = Hijo(d, "Percepciones");
        var ddsl = Hijo(d, "Deducciones");
        var oth  = Hijo(d, "OtrosPagos");
        // The comprobante Total is used twice: in the QR query and as "Neto a pagar". It is not
        // recomputed from the payroll totals.
        decimal totalAdvantageNeto = Dec(raiz, "Total");
        var sello = Attr(raiz, "Sello") ?? "";
        // QR: url + id + re + rr + tt + fe (últimos 8 caracteres del sello)
        var qu  = "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx";
        // Each part is URI-escaped. tt always has six invariant-culture decimals, so a Total of
        // 12345.5 becomes "12345.500000". fe takes the last 8 characters of the seal, or the whole
        // seal if it is shorter.
        var qs  = qu + $"?id={Uri.EscapeDataString(uuid)}" + $"&re={Uri.EscapeDataString(Attr(em, "Rfc") ?? "")}" + $"&rr={Uri.EscapeDataString(Attr(re, "Rfc") ?? "")}" + $"&tt={totalAdvantageNeto.ToString("0.000000", CultureInfo.InvariantCulture)}" + $"&fe={Uri.EscapeDataString(sello.Length >= 8 ? sello.Substring(sello.Length - 8) : sello)}";
        // The PNG is built with 4 pixels per module at error-correction level M and embedded as a
        // data URI, so the QR needs no separate request when the PDF is rendered. The using blocks
        // dispose the generator and the QR data.
        string qr;
        using (var g = new QRCoder.QRCodeGenerator())
        using (var qd = g.CreateQrCode(qs, QRCoder.QRCodeGenerator.ECCLevel.M))
        using (var png = new QRCoder.PngByteQRCode(qd))
            qr = $"data:image/png;base64,{Convert.ToBase64String(png.GetGraphic(4, true))}";

        // Cadena original del complemento de certificación: los atributos
        // vacíos del timbre se omiten.
        var selloCads = new[] { Attr(p, "Version"), Attr(p, "UUID"), Attr(p, "FechaTimbrado"), Attr(p, "RfcProvCertif"), Attr(p, "Leyenda"), Attr(p, "SelloCFD"), Attr(p, "NoCertificadoSAT") };
        // The order is fixed by the array above, and blank or whitespace-only attributes are
        // dropped. For example, Version "a", UUID "b" and every other attribute missing gives
        // "||a|b||".
        var cadena = "||" + string.Join("|", selloCads.Where(x => !string.IsNullOrWhiteSpace(x))) + "||";

        // ── HTML ──
        var sb = new StringBuilder();
        // The encoded UUID goes into the title, and everything that follows is appended to the
        // same builder in page order.
        sb.Append(@"<!DOCTYPE html><html lang=""es-MX""><head><meta charset=""UTF-8""><meta name=""viewport"" content=""width=device-width, initial-scale=1.0""><title>CFDI PAGO DE NÓMINA ").Append(Html(uuid)).Append(@"</title>");
        sb.Append(@"<link href=""https://fonts.googleapis.com/css2?family=Inter:wght@300;400;500;600;700;800&display=swap"" rel=""stylesheet"">");
        sb.Append(@"<link href=""https://fonts.googleapis.com/css2?family=IBM+Plex+Mono:wght@400;500&display=swap"" rel=""stylesheet"">");
        // These classes are referenced by the fragments below. Renaming a class here means
        // changing the matching markup strings.
        sb.Append(@"<style>
*{margin:0;padding:0;font-family:'Inter',sans-serif}
body{background:#fff;color:#1A1A1A;font-size:8pt;line-height:1.2}
.doc{width:8.5in;max-width:100%;margin:0 auto;background:#fff}
.cab{border-bottom:2pt solid #000}
.cE{padding:8pt 12pt;width:50%}
.name{font-size:11pt;font-weight:800}.rfc{font-size:9pt}.reg{font-size:7.5pt;color:#666;margin-bottom:4pt}
.gr{display:flex}
.qr{width:22%;padding:6pt;border-right:1pt solid #E2E8F0;text-align:center}.qr img{width:50%}
.mini{font-size:6pt;font-weight:600;color:#666;letter-spacing:.06em;margin-bottom:2pt;font-family:'JetBrains Mono',monospace}
.cDoc{width:78%;padding:8pt 12pt;display:grid;grid-template-columns:1fr 1fr;gap:0 12pt}
.cFol{width:50%;padding:8pt 12pt}
.dr{font-size:7pt;padding:1pt 0;border-bottom:1pt solid #E2E8F0}.dr b{font-weight:600;color:#555}
.cRc{border-bottom:1pt solid #DDD;padding:8pt 12pt}
.rName{font-size:10pt;font-weight:800}.rRfc{font-size:8pt;margin-bottom:4pt}
.rGrid{display:grid;grid-template-columns:1fr 1fr;gap:0 12pt}
.rf{font-size:7pt;padding:1pt 0}.rf b{font-weight:600;color:#555}
.rw{display:grid;grid-template-columns:1fr 1fr 1fr;gap:0 12pt;padding-top:4pt;border-top:1pt solid #E2E8F0;margin-top:4pt}
.rfh{font-size:6.5pt;font-weight:700;text-transform:uppercase;letter-spacing:.05em;color:#555}.rfv{font-size:7pt;font-weight:600;font-family:'JetBrains Mono',monospace}
.cTc{background:#000;color:#fff;padding:8pt 12pt;text-align:center;font-size:9pt;font-weight:700;letter-spacing:.16em}
.cSec{padding:6pt 12pt;border-bottom:1pt solid #EEE}.cSec:last-of-type{border-bottom:none}
.st{font-size:7pt;font-weight:700;text-transform:uppercase;letter-spacing:.08em;color:#333;margin-bottom:4pt}
.pt{width:100%;border-collapse:collapse}.pt thead th{font-size:6pt;font-weight:700;text-transform:uppercase;letter-spacing:.04em;color:#fff;background:#1e293b;padding:3pt;text-align:left;white-space:nowrap}
.pt thead th.n{text-align:right;width:90pt}.pt tbody td{font-size:6.5pt;padding:2.5pt 3pt;border-bottom:1pt solid #E2E8F0}
.pt tbody td.n{text-align:right;font-family:'JetBrains Mono',monospace}.pt tbody td.cl{font-weight:600}.pt tbody tr:nth-child(even) td{background:#fafafa}
.dt{width:100%;border-collapse:collapse}.dt th{font-size:6pt;font-weight:700;text-transform:uppercase;background:#DDD;color:#333;text-align:left;padding:2.5pt}
.dt th.n{text-align:right;width:130pt}.dt td{font-size:6.5pt;padding:2.5pt;border-bottom:1pt solid #EEE}.dt td.n{text-align:right;font-family:'JetBrains Mono',monospace}
.he{width:100%;border-collapse:collapse}.he th{font-size:6pt;font-weight:700;text-transform:uppercase;background:#b97a00;color:#fff;text-align:left;padding:2.5pt}
.he th.n{text-align:right;width:100pt}.he td{font-size:6.5pt;padding:2.5pt;border-bottom:1pt solid #EEE}.he td.n{text-align:right;font-family:'JetBrains Mono',monospace}
.cTotK{background:#000;color:#fff;padding:8pt 12pt;text-align:center;font-size:9pt;font-weight:700;letter-spacing:.16em}
.cTot{padding:8pt 12pt;display:flex;justify-content:space-between;align-items:center;border-bottom:1pt solid #E2E8F0}
.cTotL{font-size:7pt;color:#555;line-height:1.3;padding-top:4pt}
.cTotL b{display:block;font-size:7.5pt;font-weight:700;text-transform:uppercase;color:#333}
.tg{font-size:13pt;font-weight:700;font-family:'JetBrains Mono',monospace;text-align:right}
.cNot{padding:6pt 12pt;border-bottom:1pt solid #EEE}.cNot .nt{font-size:6.5pt;color:#666;line-height:1.3}
.cSel{padding:8pt 12pt}
.sb{background:#F5F5F5;border:.5pt solid #DDD;padding:6pt;word-break:break-all}
.sbl{font-size:6pt;font-weight:700;text-transform:uppercase;letter-spacing:.05em;color:#666;margin-bottom:2pt}
.sbv{font-size:5.5pt;font-family:'JetBrains Mono',monospace;line-height:1.1}.sbv.bl{font-weight:500}
.cFo{padding:6pt 12pt;text-align:center;border-top:1pt solid #EEE}
.foT{font-size:4.5pt;font-weight:700;text-transform:uppercase;letter-spacing:.04em;color:#666;font-family:'JetBrains Mono',monospace;line-height:1.6}
.foM{font-size:4.5pt;color:#888;margin-top:4pt}
</style></head><body><div class=""doc"">");
        // The divs opened here (cab, gr, cE) are closed together with cFol by the
        // "</div></div></div></div>" at the end of the emitter chain. Adding blocks must keep that
        // balance.
        sb.Append(@"<div class=""cab""><div class=""gr""><div class=""cE"">");

        // Logo del emisor (data-URI o http) a la izquierda del bloque.
        if (!string.IsNullOrWhiteSpace(logoUri) && (logoUri!.StartsWith("data:image") || logoUri.StartsWith("http")))
            sb.Append("<img src=\"").Append(Html(logoUri)).Append("\" alt=\"\" onerror=\"this.style.display='none'\" style=\"max-width:50pt;max-height:36pt;vertical-align:middle;margin-right:8pt\" />");

        // Cabecera Emisor + datos del comprobante
        sb.Append(@"<div class=""emi"">").Append(@"<div class=""name"">").Append(Html(Attr(em, "Nombre")))
          .Append(@"</div>").Append(@"<div class=""rfc"">RFC: ").Append(Html(Attr(em, "Rfc")))
          .Append(@"</div><div class=""reg"">Régimen fiscal: ").Append(Html(Attr(em, "RegimenFiscal"))).Append(@"</div>")
          .Append(@"<div class=""reg"">Registro patronal: ").Append(Html(Attr(e, "RegistroPatronal")))
          .Append(@" · Lugar de expedición: ").Append(Html(Attr(raiz, "LugarExpedicion"))).Append(@"</div>")
          .Append(@"</div></div><div class=""cFol"">")
          .Append(@"<div class=""dr""><b>Versión CFDI:</b> ").Append(Html(Attr(raiz, "Version")))
          .Append(@" · <b>Nómina:</b> ").Append(Html(Attr(d, "Version"))).Append(@"</div>")
          .Append(@"<div class=""dr""><b>Serie y folio:</b> ").Append(Html(string.Join("-", new[] { Attr(raiz, "Serie"), Attr(raiz, "Folio") }.Where(x => !string.IsNullOrWhiteSpace(x))))).Append(@"</div>")
          .Append(@"<div class=""dr""><b>Fecha de emisión:</b> ").Append(Html((Attr(raiz, "Fecha") ?? "").Replace('T', ' '))).Append(@"</div>")
          .Append(@"<div class=""dr""><b>Tipo de nómina:</b> ").Append(Attr(d, "TipoNomina") == "O" ? "Ordinaria" : "Extraordinaria").Append(@"</div></div></div></div>");

        // Bloque Receptor + datos laborales y del periodo
        sb.Append(@"<div class=""cRc""><div class=""rName"">").Append(Html(Attr(re, "Nombre"))).Append(@"</div>")
          .Append(@"<div class=""rfc"">RFC: ").Append(Html(Attr(re, "Rfc")))
          .Append(@"</div><div class=""rGrid""><div class=""rf""><b>CURP:</b> ").Append(Html(Attr(nr, "Curp"))).Append(@"</div>")
          .Append(@"<div class=""rf""><b>NSS:</b> ").Append(Html(Attr(nr, "NumSeguridadSocial")))
          .Append(@" · <b>No. empleado:</b> ").Append(Html(Attr(nr, "NumEmpleado"))).Append(@"</div>");
        // The row is written only when at least one of the two attributes has content.
        if (!string.IsNullOrWhiteSpace(Attr(nr, "Departamento")) || !string.IsNullOrWhiteSpace(Attr(nr, "Puesto")))
        {
            // The values are joined with " — " only when both are present. A single value is shown
            // alone.
            sb.Append(@"<div class=""rf""><b>Departamento / Puesto:</b> ").Append(Html(string.Join(" — ", new[] { Attr(nr, "Departamento"), Attr(nr, "Puesto") }.Where(x => !string.IsNullOrWhiteSpace(x))))).Append(@"</div>");
        }
        // Antigüedad is printed as it comes from the XML. NumDiasPagados uses "0.###", so 15.000
        // prints as "15" and 7.5 as "7.5". The two salaries are shown through Monto with thousands
        // separators.
        sb.Append(@"<div class=""rf""><b>Inicio relación laboral:</b> ").Append(Html(FechaHora(Attr(nr, "FechaInicioRelLaboral"))))
          .Append(@" · <b>Antigüedad:</b> ").Append(Html(Attr(nr, "Antigüedad"))).Append(@"</div>")
          .Append(@"<div class=""rf""><b>Tipo de régimen:</b> ").Append(Html(ConDescripcion(CatalogoRegimen, Attr(nr, "TipoRegimen")))).Append(@"</div>")
          .Append(@"</div><div class=""rGrid"">")
          .Append(@"<div class=""rf""><b>Periodo de pago:</b> ").Append(Html(FechaHora(Attr(d, "FechaInicialPago")))).Append(" al ").Append(Html(FechaHora(Attr(d, "FechaFinalPago")))).Append(@"</div>")
          .Append(@"<div class=""rf""><b>Fecha de pago:</b> ").Append(Html(FechaHora(Attr(d, "FechaPago")))).Append(@"</div>")
          .Append(@"<div class=""rf""><b>Días pagados:</b> ").Append(Dec(d, "NumDiasPagados").ToString("0.###", CulturaMx)).Append(@"</div>")
          .Append(@"<div class=""rf""><b>Periodicidad de pago:</b> ").Append(Html(ConDescripcion(CatalogoPago, Attr(nr, "PeriodicidadPago")))).Append(@"</div>")
          .Append(@"<div class=""rf""><b>Salario base de cotización:</b> $").Append(Monto(Dec(nr, "SalarioBaseCotApor"))).Append(@"</div>")
          .Append(@"<div class=""rf""><b>Salario diario integrado:</b> $").Append(Monto(Dec(nr, "SalarioDiarioIntegrado"))).Append(@"</div>")
          .Append(@"</div></div>");

        // ── Percepciones: Gravado / Exento / Total ──
        var listaP = System.Linq.Enumerable.ToList(Hijos(pdsl, "Percepcion"));
        // The section and its table header appear only when there is at least one Percepcion.
        if (listaP.Count > 0)
        {
            sb.Append(@"<div class=""cSec""><div class=""st"">PERCEPCIONES</div><table class=""pt""><thead><tr><th>Tipo</th><th>Clave</th><th>Concepto</th><th class=""n"">Gravado</th><th class=""n"">Exento</th><th class=""n"">Total</th></tr></thead><tbody>");
            foreach (var x in listaP)
            {
                // The Total column is computed for each row as ImporteGravado plus ImporteExento
                // rather than read from the XML. For example, 1,000.00 taxed and 250.00 exempt
                // gives 1,250.00. Missing amounts count as 0.
                sb.Append(@"<tr><td>").Append(Html(Attr(x, "TipoPercepcion"))).Append(@"</td><td>").Append(Html(Attr(x, "Clave"))).Append(@"</td><td>").Append(Html(Attr(x, "Concepto"))).Append(@"</td><td class=""n"">$").Append(Monto(Dec(x, "ImporteGravado"))).Append(@"</td><td class=""n"">$").Append(Monto(Dec(x, "ImporteExento"))).Append(@"</td><td class=""n"">$").Append(Monto(Dec(x, "ImporteGravado") + Dec(x, "ImporteExento"))).Append(@"</td></tr>");
            }
            sb.Append(@"</tbody></table></div>");
        }

        // ── Deducciones: importe único ──
        var listaD = System.Linq.Enumerable.ToList(Hijos(ddsl, "Deduccion"));
        // A deduction carries a single Importe, so this table uses the narrower four-column layout
        // of the dt class.
        if (listaD.Count > 0)
        {
            sb.Append(@"<div class=""cSec""><div class=""st"">DEDUCCIONES</div><table class=""dt""><thead><tr><th>Tipo</th><th>Clave</th><th>Concepto</th><th class=""n"">Importe</th></tr></thead><tbody>");
            foreach (var x in listaD)
                sb.Append(@"<tr><td>").Append(Html(Attr(x, "TipoDeduccion"))).Append(@"</td><td>").Append(Html(Attr(x, "Clave"))).Append(@"</td><td>").Append(Html(Attr(x, "Concepto"))).Append(@"</td><td class=""n"">$").Append(Monto(Dec(x, "Importe"))).Append(@"</td></tr>");
            sb.Append(@"</tbody></table></div>");
        }

        // ── Otros pagos (con subsidio causado si viene) ──
        var listaH = System.Linq.Enumerable.ToList(Hijos(oth, "OtroPago"));
        // The section appears only when at least one OtroPago exists. It reuses the pt table
        // styling of the earnings section.
        if (listaH.Count > 0)
        {
            sb.Append(@"<div class=""cSec""><div class=""st"">OTROS PAGOS</div><table class=""pt""><thead><tr><th>Tipo</th><th>Clave</th><th>Concepto</th><th class=""n"">Subsidio causado</th><th class=""n"">Importe</th></tr></thead><tbody>");
            foreach (var h in listaH)
            {
                // SubsidioCausado is formatted only when this child element exists on the row.
                var subsidio = Hijo(h, "SubsidioAlEmpleo");
                sb.Append(@"<tr><td>").Append(Html(Attr(h, "TipoOtroPago"))).Append(@"</td><td>").Append(Html(Attr(h, "Clave"))).Append(@"</td><td>").Append(Html(Attr(h, "Concepto"))).Append(@"</td><td class=""n"">$").Append(subsidio != null ? Monto(Dec(subsidio, "SubsidioCausado")) : "").Append(@"</td><td class=""n"">$").Append(Monto(Dec(h, "Importe"))).Append(@"</td></tr>");
            }
            sb.Append(@"</tbody></table></div>");
        }

        // ── Bloque del TOTAL ──
        sb.Append(@"<div class=""cSec""><table class=""dt""><tbody><tr><td>Total percepciones</td><td class=""n"">$").Append(Monto(Dec(d, "TotalPercepciones"))).Append(@"</td></tr>");
        // A missing or unparseable TotalOtrosPagos reads as 0, so the row is left out. Zero and
        // negative totals are also left out.
        if (Dec(d, "TotalOtrosPagos") > 0m)
        {
            sb.Append(@"<tr><td>Total otros pagos</td><td class=""n"">$").Append(Monto(Dec(d, "TotalOtrosPagos"))).Append(@"</td></tr>");
        }
        // The net row and the amount in words both use the comprobante Total, not total earnings
        // minus deductions. " M.N." is appended to the converted text before HTML encoding.
        sb.Append(@"<tr><td>Total deducciones</td><td class=""n"">$").Append(Monto(Dec(d, "TotalDeducciones"))).Append(@"</td></tr>")
          .Append(@"<tr><td><b>Neto a pagar</b></td><td class=""n""><b>$").Append(Monto(totalAdvantageNeto)).Append(@"</b></td></tr></tbody></table>")
          .Append(@"<div class=""cTotL""><b>Importe con letra</b>").Append(Html(EnlaceComercialPro.Services.NumeroALetrasHelper.ConvertirPesos(totalAdvantageNeto))).Append(@"</div></div>");

        // ── QR + datos del timbre + sellos ──
        sb.Append(@"<div class=""cSel""><div class=""gr""><div class=""qr""><img src=""").Append(qr).Append(@""" alt=""QR SAT""/></div><div class=""cDoc"">")
          .Append(@"<div class=""dr""><b>Folio fiscal:</b> ").Append(Html(Attr(p, "UUID") ?? uuid)).Append(@"</div>")
          .Append(@"<div class=""dr""><b>Fecha y hora de certificación:</b> ").Append(Html((Attr(p, "FechaTimbrado") ?? "").Replace('T', ' ')))
          .Append(@"</div><div class=""dr""><b>No. de certificado del emisor:</b> ").Append(Html(Attr(raiz, "NoCertificado")))
          .Append(@"</div><div class=""dr""><b>No. de certificado del SAT:</b> ").Append(Html(Attr(p, "NoCertificadoSAT"))).Append(@"</div>")
          .Append(@"<div class=""dr""><b>RFC del proveedor de certificación:</b> ").Append(Html(Attr(p, "RfcProvCertif")))
          .Append(@"</div><div class=""dr""><b>Uso del CFDI:</b> ").Append(Html(Attr(re, "UsoCFDI")))
          .Append(@"</div><div class=""dr""><b>Método de pago:</b> ").Append(Html(Attr(raiz, "MetodoPago")))
          .Append(@"</div><div class=""dr""><b>Moneda:</b> ").Append(Html(Attr(raiz, "Moneda"))).Append(@"</div>")
          .Append(@"</div></div><div class=""sb""><div class=""sbl"">Sello digital del CFDI</div><div class=""sbv bl"">").Append(HtmlLargo(sello)).Append(@"</div>")
          .Append(@"</div><div class=""sb""><div class=""sbl"">Sello del SAT</div><div class=""sbv bl"">").Append(HtmlLargo(Attr(p, "SelloSAT"))).Append(@"</div>")
          .Append(@"</div><div class=""sb""><div class=""sbl"">Cadena original del complemento de certificación SAT</div><div class=""sbv"">").Append(HtmlLargo(cadena)).Append(@"</div>")
          .Append(@"</div></div>")
          .Append(@"<div class=""cFo""><div class=""foT"">Este documento es una representación impresa de un CFDI</div></div>")
          .Append(@"</div></body></html>");
        // Returns the complete HTML document. Nothing is written to disk, and the caller uses
        // NombreArchivo for the PDF name.
        return sb.ToString();
    }

    // Conserva letras, dígitos y guiones.
    internal static string SoloAlfanumerico(string s) =>
        new(s.Where(ch => char.IsLetterOrDigit(ch) || ch == '-').ToArray());
}
