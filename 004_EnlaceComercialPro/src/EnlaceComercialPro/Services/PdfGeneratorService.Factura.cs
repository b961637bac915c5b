/*
 * Fills an HTML invoice template with values read from a CFDI XML document and can print the
 * result to a PDF through headless Chromium. Each public entry point builds the HTML in
 * BuildHtmlFromXmlAsync, which chains string replacements in a fixed order: extra tokens, logo,
 * header fields, seals and QR link, then the optional payment complement and its DETAIL blocks. A
 * final pass strips any bracketed placeholder still left. The logo override and extra tokens are
 * instance state, so once set they apply to every later call on the same object.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using System.Xml.Linq;
using Microsoft.Playwright;

namespace EnlaceComercialPro.Services;

/// <summary>
/// One instance is bound to one template path; the logo override and extra tokens set through its
/// methods persist and feed every later build.
/// </summary>
public class PdfGeneratorService
{
    private readonly string _htmlTemplatePath;
    private string? _logoPathOverride;
    private IDictionary<string, string>? _extraTokens;

    public PdfGeneratorService(string templatePath)
    {
        // The path is not checked here; a missing template only fails when a build runs.
        _htmlTemplatePath = templatePath;
    }

    public void SetLogoOverride(string logoPath)
    {
        // The path is stored as given; if the file does not exist when a build runs, the logo is
        // silently left empty.
        _logoPathOverride = logoPath;
    }

    public async Task<byte[]> GenerarFacturaPdfAsync(string xmlContent)
    {
        // The PDF is rendered from the exact HTML that GenerarFacturaHtmlAsync would return for
        // the same XML and instance state.
        string html = await BuildHtmlFromXmlAsync(xmlContent);
        return await GenerarPdfDesdeHtmlAsync(html);
    }

    public Task<string> GenerarFacturaHtmlAsync(string xmlContent)
    {
        // This overload leaves _extraTokens untouched, so tokens set by the two-argument overload
        // on this instance still apply.
        return BuildHtmlFromXmlAsync(xmlContent);
    }

    /// <summary>
    /// Same, with literal token/value pairs applied to the raw template before the XML fields
    /// (carried from the left-out PdfGeneratorService.cs; kept for later calls on this instance).
    /// </summary>
    public Task<string> GenerarFacturaHtmlAsync(string xmlContent, IDictionary<string, string>? extraTokens)
    {
        // Passing null clears any tokens stored by an earlier call.
        _extraTokens = extraTokens;
        return BuildHtmlFromXmlAsync(xmlContent);
    }

    private async Task<string> BuildHtmlFromXmlAsync(string xmlContent)
    {
        if (string.IsNullOrWhiteSpace(xmlContent))
            throw new ArgumentException("El XML proporcionado está vacío.");

        if (!File.Exists(_htmlTemplatePath))
            throw new FileNotFoundException($"No se encontró la plantilla HTML en: {_htmlTemplatePath}");

        // XDocument.Parse throws on malformed XML before any template work happens.
        var doc = XDocument.Parse(xmlContent);
        
        XNamespace cfdi = "http://www.sat.gob.mx/cfd/3";
        // The version is chosen by a substring test on the raw text, not on the root namespace;
        // anything without the 4.0 URI is read with the 3.x namespace.
        if (xmlContent.Contains("http://www.sat.gob.mx/cfd/4"))
            cfdi = "http://www.sat.gob.mx/cfd/4";
            
        XNamespace tfd = "http://www.sat.gob.mx/TimbreFiscalDigital";
        XNamespace pagos20 = "http://www.sat.gob.mx/Pagos20";
        XNamespace pagos10 = "http://www.sat.gob.mx/Pagos";

        var comprobante = doc.Root;
        if (comprobante == null) throw new Exception("XML inválido, no contiene nodo Comprobante.");

        var emisor = comprobante.Element(cfdi + "Emisor");
        var receptor = comprobante.Element(cfdi + "Receptor");
        // A missing Complemento or stamp element leaves timbre null, and every stamp-derived token
        // then becomes an empty string.
        var timbre = comprobante.Element(cfdi + "Complemento")?.Element(tfd + "TimbreFiscalDigital");

        // On .NET 8 this encoding name resolves only after CodePagesEncodingProvider is
        // registered, so it is registered here.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
        string htmlTemplate = await File.ReadAllTextAsync(_htmlTemplatePath, Encoding.GetEncoding("windows-1252"));
        // Extra tokens run before the XML fields, so a replacement value may itself contain a
        // bracketed field token that the later steps will fill.
        if (_extraTokens != null)
            foreach (var t in _extraTokens)
                htmlTemplate = htmlTemplate.Replace(t.Key, t.Value ?? "");

        // Logo override
        string logoBase64 = "";
        if (!string.IsNullOrEmpty(_logoPathOverride) && File.Exists(_logoPathOverride))
        {
            byte[] logoBytes = File.ReadAllBytes(_logoPathOverride);
            string ext = Path.GetExtension(_logoPathOverride).ToLowerInvariant().TrimStart('.');
            // Only png and gif are recognised; any other extension, or none, is labelled jpeg in
            // the data URI.
            string mime = ext == "png" ? "png" : (ext == "gif" ? "gif" : "jpeg");
            logoBase64 = $"data:image/{mime};base64,{Convert.ToBase64String(logoBytes)}";
        }
        htmlTemplate = htmlTemplate.Replace("[LogoEmpresa]", logoBase64);

        // Emisor y Receptor
        htmlTemplate = htmlTemplate.Replace("[EmisorNombre]", HtmlEncode(emisor?.Attribute("Nombre")?.Value));
        // Replace is case-sensitive, so both spellings of the RFC token are filled separately.
        htmlTemplate = htmlTemplate.Replace("[EmisorRfc]", HtmlEncode(emisor?.Attribute("Rfc")?.Value));
        htmlTemplate = htmlTemplate.Replace("[EmisorRFC]", HtmlEncode(emisor?.Attribute("Rfc")?.Value));
        htmlTemplate = htmlTemplate.Replace("[EmisorRegimenFiscal33]", HtmlEncode(emisor?.Attribute("RegimenFiscal")?.Value));

        htmlTemplate = htmlTemplate.Replace("[ReceptorNombre]", HtmlEncode(receptor?.Attribute("Nombre")?.Value));
        htmlTemplate = htmlTemplate.Replace("[ReceptorRfc]", HtmlEncode(receptor?.Attribute("Rfc")?.Value));
        htmlTemplate = htmlTemplate.Replace("[ReceptorRFC]", HtmlEncode(receptor?.Attribute("Rfc")?.Value));
        htmlTemplate = htmlTemplate.Replace("[ResidenciaFiscal33]", HtmlEncode(receptor?.Attribute("ResidenciaFiscal")?.Value));
        htmlTemplate = htmlTemplate.Replace("[NumRegIdTrib]", HtmlEncode(receptor?.Attribute("NumRegIdTrib")?.Value));

        // Encabezado Comprobante
        htmlTemplate = htmlTemplate.Replace("[LugarExpedicion33]", HtmlEncode(comprobante.Attribute("LugarExpedicion")?.Value));
        htmlTemplate = htmlTemplate.Replace("[FechaEmision]", HtmlEncode(comprobante.Attribute("Fecha")?.Value));
        htmlTemplate = htmlTemplate.Replace("[Serie]", HtmlEncode(comprobante.Attribute("Serie")?.Value));
        // Because tokens include the closing bracket, replacing [Serie] does not touch
        // [SeriePago], and the same holds for Folio and NoCertificado below.
        htmlTemplate = htmlTemplate.Replace("[SeriePago]", HtmlEncode(comprobante.Attribute("Serie")?.Value));
        htmlTemplate = htmlTemplate.Replace("[Folio]", HtmlEncode(comprobante.Attribute("Folio")?.Value));
        htmlTemplate = htmlTemplate.Replace("[FolioPago]", HtmlEncode(comprobante.Attribute("Folio")?.Value));
        htmlTemplate = htmlTemplate.Replace("[ClaveConfirmacion33]", HtmlEncode(comprobante.Attribute("Confirmacion")?.Value));
        htmlTemplate = htmlTemplate.Replace("[UUID]", HtmlEncode(timbre?.Attribute("UUID")?.Value));
        htmlTemplate = htmlTemplate.Replace("[NoCertificadoSAT]", HtmlEncode(timbre?.Attribute("NoCertificadoSAT")?.Value));
        htmlTemplate = htmlTemplate.Replace("[NoCertificado]", HtmlEncode(comprobante.Attribute("NoCertificado")?.Value));

        // Replace hardcoded logo paths with base64
        string[] cidPlaceholders = {
            @"C:\Compac\ComercialSP\LOGOCHIKYSIBC.JPG",
            @"C:\Compac\ComercialSP\LOGOCHIKYS.JPG",
            @"C:\Compac\ComercialSP\LOGOQUAVERO.jpg",
            @"C:\Compac\ComercialSP\LOGOQUAVERO.png",
            @"C:\Compac\ComercialSP\logozenlelio.png"
        };

        // Each fixed image path is swapped for the logo data URI in both quote styles; with no
        // usable override the src becomes empty.
        foreach (var cid in cidPlaceholders)
        {
            htmlTemplate = htmlTemplate.Replace($"src=\"{cid}\"", $"src=\"{logoBase64}\"");
            htmlTemplate = htmlTemplate.Replace($"src='{cid}'", $"src='{logoBase64}'");
        }

        // CFDI Relacionados
        var relacionados = comprobante.Element(cfdi + "CfdiRelacionados");
        htmlTemplate = htmlTemplate.Replace("[CFDTipoRelacion]", HtmlEncode(relacionados?.Attribute("TipoRelacion")?.Value));
        // Several related UUIDs are joined with ", "; an element with no UUID attribute
        // contributes an empty entry.
        var uuidsRelacionados = relacionados?.Elements(cfdi + "CfdiRelacionado")?.Select(x => x.Attribute("UUID")?.Value ?? "");
        htmlTemplate = htmlTemplate.Replace("[CFDUUIDRelacionados]", uuidsRelacionados != null ? HtmlEncode(string.Join(", ", uuidsRelacionados)) : "");

        // QR y Sellos
        string selloCFD = timbre?.Attribute("SelloCFD")?.Value ?? "";
        string uuid = timbre?.Attribute("UUID")?.Value ?? "";
        // The total is parsed with the invariant culture so a value like "1160.5" becomes
        // "1160.50" whatever the machine locale; an unparsable or missing total yields "0.00".
        decimal.TryParse(comprobante.Attribute("Total")?.Value ?? "0", System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out decimal totalDecimal);
        string total = totalDecimal.ToString("F2", System.Globalization.CultureInfo.InvariantCulture);
        string rfcEmisor = emisor?.Attribute("Rfc")?.Value ?? "";
        string rfcReceptor = receptor?.Attribute("Rfc")?.Value ?? "";
        
        // The fe parameter takes the last eight characters of SelloCFD; a shorter seal is used
        // whole, and an empty one gives an empty parameter.
        string urlVerificacionSAT = $"https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id={uuid}&re={rfcEmisor}&rr={rfcReceptor}&tt={total}&fe={(selloCFD.Length > 8 ? selloCFD.Substring(selloCFD.Length - 8) : selloCFD)}";
        // The verification link is escaped as a single query value of a public QR-image service,
        // so its own & and = characters do not split the outer URL.
        string qrCodeUrl = $"https://api.qrserver.com/v1/create-qr-code/?size=150x150&data={Uri.EscapeDataString(urlVerificacionSAT)}";

        htmlTemplate = htmlTemplate.Replace("[SelloSAT]", HtmlEncode(timbre?.Attribute("SelloSAT")?.Value));
        htmlTemplate = htmlTemplate.Replace("[SelloCFD]", HtmlEncode(selloCFD));
        
        // Missing stamp attributes leave empty fields between the pipes, keeping the field count
        // fixed.
        string cadenaOriginal = $"||1.1|{uuid}|{timbre?.Attribute("FechaTimbrado")?.Value ?? ""}|{timbre?.Attribute("RfcProvCertif")?.Value ?? ""}|{selloCFD}|{timbre?.Attribute("NoCertificadoSAT")?.Value ?? ""}||";
        htmlTemplate = htmlTemplate.Replace("[cadenaOriginalComplemento]", HtmlEncode(cadenaOriginal));

        // HTML encoding turns & into &amp;, which the browser decodes back when it reads the
        // attribute, so the QR request URL stays intact.
        htmlTemplate = htmlTemplate.Replace("[CodigoBidimensional]", HtmlEncode(qrCodeUrl));

        // Pagos Data
        var pagosNode = comprobante.Element(cfdi + "Complemento")?.Element(pagos20 + "Pagos")
                        ?? comprobante.Element(cfdi + "Complemento")?.Element(pagos10 + "Pagos");
        // Without a payment complement the DETAIL blocks stay in the output as written and only
        // their bracketed tokens are removed by the final cleanup.
        if (pagosNode != null)
        {
            // Only the first Pago is rendered; additional payments in the same complement are
            // ignored.
            var pago = pagosNode.Elements(pagos20 + "Pago").FirstOrDefault() ?? pagosNode.Elements(pagos10 + "Pago").FirstOrDefault();
            if (pago != null)
            {
                htmlTemplate = htmlTemplate.Replace("[RfcEmisorCtaOrd]", HtmlEncode(pago.Attribute("RfcEmisorCtaOrd")?.Value));
                htmlTemplate = htmlTemplate.Replace("[NomBancoOrdExt]", HtmlEncode(pago.Attribute("NomBancoOrdExt")?.Value));
                htmlTemplate = htmlTemplate.Replace("[CtaOrdenante]", HtmlEncode(pago.Attribute("CtaOrdenante")?.Value));
                htmlTemplate = htmlTemplate.Replace("[RfcEmisorCtaBen]", HtmlEncode(pago.Attribute("RfcEmisorCtaBen")?.Value));
                htmlTemplate = htmlTemplate.Replace("[CtaBeneficiario]", HtmlEncode(pago.Attribute("CtaBeneficiario")?.Value));
                
                string fechaPagoVal = pago.Attribute("FechaPago")?.Value ?? "";
                string prettyPagoDate = fechaPagoVal;
                string pagoTime = "";
                // DateTime.TryParse uses the current culture; on failure the raw attribute text is
                // shown as the date and the time token is emptied.
                if (DateTime.TryParse(fechaPagoVal, out var dt))
                {
                    prettyPagoDate = dt.ToString("dd/MM/yyyy");
                    pagoTime = dt.ToString("HH:mm:ss");
                }
                htmlTemplate = htmlTemplate.Replace("[Format(Pago_FechaPago,Medium Date)]", HtmlEncode(prettyPagoDate));
                htmlTemplate = htmlTemplate.Replace("[Format(Pago_FechaPago,hh:nn:ss)]", HtmlEncode(pagoTime));

                htmlTemplate = htmlTemplate.Replace("[Pago_FormaDePagoP]", HtmlEncode(pago.Attribute("FormaDePagoP")?.Value));
                htmlTemplate = htmlTemplate.Replace("[Pago_MonedaP]", HtmlEncode(pago.Attribute("MonedaP")?.Value));
                htmlTemplate = htmlTemplate.Replace("[Pago_TipoCambioP]", HtmlEncode(pago.Attribute("TipoCambioP")?.Value));
                // ParseDecimal formats with the current culture, unlike the invariant total used
                // for the QR link.
                htmlTemplate = htmlTemplate.Replace("[Format(Pago_Monto,Standard)]", HtmlEncode(ParseDecimal(pago.Attribute("Monto")?.Value)));
                htmlTemplate = htmlTemplate.Replace("[Pago_Monto_Standard]", HtmlEncode(ParseDecimal(pago.Attribute("Monto")?.Value)));
                htmlTemplate = htmlTemplate.Replace("[Pago_NumOperacion]", HtmlEncode(pago.Attribute("NumOperacion")?.Value));
                htmlTemplate = htmlTemplate.Replace("[Pago_TipoCadPago]", HtmlEncode(pago.Attribute("TipoCadPago")?.Value));
                htmlTemplate = htmlTemplate.Replace("[Pago_CertPago]", HtmlEncode(pago.Attribute("CertPago")?.Value));
                htmlTemplate = htmlTemplate.Replace("[CadenaPago]", HtmlEncode(pago.Attribute("CadenaPago")?.Value));
                htmlTemplate = htmlTemplate.Replace("[SelloPago]", HtmlEncode(pago.Attribute("SelloPago")?.Value));

                // Detail block 1: DoctoRelacionados
                var detailRegex = new System.Text.RegularExpressions.Regex("<DETAIL>(.*?)</DETAIL>", System.Text.RegularExpressions.RegexOptions.Singleline | System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                // Matches are collected once against the template at this point; the lazy pattern
                // pairs each opening tag with the nearest closing tag, and blocks past the second
                // are left as they are.
                var matches = detailRegex.Matches(htmlTemplate);
                
                // The first DETAIL block is a row template repeated once per related document;
                // with no related documents it is replaced by nothing.
                if (matches.Count >= 1)
                {
                    var drBlock = new StringBuilder();
                    string drTemplate = matches[0].Groups[1].Value;
                    var doctoRelacionados = pago.Elements(pagos20 + "DoctoRelacionado").ToList();
                    // Pagos 2.0 elements are preferred; the 1.0 namespace is tried only when none
                    // are found.
                    if (!doctoRelacionados.Any()) doctoRelacionados = pago.Elements(pagos10 + "DoctoRelacionado").ToList();
                    
                    foreach (var dr in doctoRelacionados)
                    {
                        string drCurrent = drTemplate;
                        drCurrent = drCurrent.Replace("[DR_IdDocumento]", HtmlEncode(dr.Attribute("IdDocumento")?.Value));
                        drCurrent = drCurrent.Replace("[DR_Serie]", HtmlEncode(dr.Attribute("Serie")?.Value));
                        drCurrent = drCurrent.Replace("[DR_Folio]", HtmlEncode(dr.Attribute("Folio")?.Value));
                        drCurrent = drCurrent.Replace("[DR_MonedaDR]", HtmlEncode(dr.Attribute("MonedaDR")?.Value));
                        // EquivalenciaDR wins over TipoCambioDR and a missing pair defaults to
                        // "1", shown as "1.000000"; an attribute present but blank still yields
                        // "0.00" from ParseDecimal.
                        string eq = HtmlEncode(ParseDecimal(dr.Attribute("EquivalenciaDR")?.Value ?? dr.Attribute("TipoCambioDR")?.Value ?? "1", "0.000000"));
                        drCurrent = drCurrent.Replace("[Format(DR_TipoCambioDR,0.00####)]", eq);
                        drCurrent = drCurrent.Replace("[Format(DR_TipoCambioDR,0.######)]", eq);
                        // When the attribute is absent the row shows "PPD".
                        drCurrent = drCurrent.Replace("[DR_MetodoDePagoDR]", HtmlEncode(dr.Attribute("MetodoDePagoDR")?.Value ?? "PPD"));
                        drCurrent = drCurrent.Replace("[DR_NumParcialidad]", HtmlEncode(dr.Attribute("NumParcialidad")?.Value));
                        drCurrent = drCurrent.Replace("[Format(DR_ImpSaldoAnt,Standard)]", HtmlEncode(ParseDecimal(dr.Attribute("ImpSaldoAnt")?.Value)));
                        drCurrent = drCurrent.Replace("[Format(DR_ImpPagado,Standard)]", HtmlEncode(ParseDecimal(dr.Attribute("ImpPagado")?.Value)));
                        drCurrent = drCurrent.Replace("[Format(DR_ImpSaldoInsoluto,Standard)]", HtmlEncode(ParseDecimal(dr.Attribute("ImpSaldoInsoluto")?.Value)));
                        drCurrent = drCurrent.Replace("[DR_ObjetoImpuesto]", HtmlEncode(dr.Attribute("ObjetoImpuesto")?.Value ?? dr.Attribute("ObjetoImpDR")?.Value));
                        drBlock.Append(drCurrent);
                    }
                    // The whole matched text, including the DETAIL tags, is replaced, so the tags
                    // do not reach the output.
                    htmlTemplate = htmlTemplate.Replace(matches[0].Value, drBlock.ToString());
                }

                // Detail block 2: Impuestos
                if (matches.Count >= 2)
                {
                    var impBlock = new StringBuilder();
                    string impTemplate = matches[1].Groups[1].Value;

                    // These totals stay zero when the payment has no tax section, so the block
                    // still renders with 0.00 amounts.
                    decimal neto = 0, ieps = 0, iva = 0, isr = 0, ivaRet = 0;

                    var impuestosP = pago.Element(pagos20 + "ImpuestosP") ?? pago.Element(pagos10 + "ImpuestosP");
                    if (impuestosP != null)
                    {
                        var trasladosP = impuestosP.Element(pagos20 + "TrasladosP")?.Elements() ?? impuestosP.Element(pagos10 + "TrasladosP")?.Elements();
                        if (trasladosP != null)
                        {
                            foreach (var traslado in trasladosP)
                            {
                                decimal.TryParse(traslado.Attribute("BaseP")?.Value, out decimal b);
                                // The net base is the first nonzero BaseP; later bases are not
                                // added. For transfers with BaseP 100 and ImporteP 16 under code
                                // "002", neto is 100 and iva is 16.
                                if (neto == 0) neto = b;

                                string tipo = traslado.Attribute("ImpuestoP")?.Value ?? "";
                                decimal.TryParse(traslado.Attribute("ImporteP")?.Value, out decimal imp);
                                // Transfer codes other than "002" and "003" are read but not added
                                // to any total.
                                if (tipo == "002") iva += imp;
                                else if (tipo == "003") ieps += imp;
                            }
                        }

                        var retencionesP = impuestosP.Element(pagos20 + "RetencionesP")?.Elements() ?? impuestosP.Element(pagos10 + "RetencionesP")?.Elements();
                        if (retencionesP != null)
                        {
                            foreach (var ret in retencionesP)
                            {
                                string tipo = ret.Attribute("ImpuestoP")?.Value ?? "";
                                decimal.TryParse(ret.Attribute("ImporteP")?.Value, out decimal imp);
                                // Retentions add into isr for "001" and ivaRet for "002"; other
                                // codes are skipped.
                                if (tipo == "001") isr += imp;
                                else if (tipo == "002") ivaRet += imp;
                            }
                        }
                    }

                    // If no transfer supplied a nonzero base, the payment amount stands in as the
                    // net figure.
                    if (neto == 0) decimal.TryParse(pago.Attribute("Monto")?.Value, out neto);

                    string impCurrent = impTemplate;
                    // These amounts are numeric strings formatted with the current culture and are
                    // inserted without HTML encoding.
                    impCurrent = impCurrent.Replace("[Format(Neto,Standard)]", neto.ToString("N2"));
                    impCurrent = impCurrent.Replace("[Format(IEPS,Standard)]", ieps.ToString("N2"));
                    impCurrent = impCurrent.Replace("[Format(IVA,Standard)]", iva.ToString("N2"));
                    impCurrent = impCurrent.Replace("[Format(IVA_RET,Standard)]", ivaRet.ToString("N2"));
                    impCurrent = impCurrent.Replace("[Format(ISR_RET,Standard)]", isr.ToString("N2"));

                    // Three token spellings for the paid total all receive the same formatted
                    // Monto.
                    string montoTotalPago = HtmlEncode(ParseDecimal(pago.Attribute("Monto")?.Value));
                    impCurrent = impCurrent.Replace("[Format(Pago_Monto,Standard)]", montoTotalPago);
                    impCurrent = impCurrent.Replace("[Format(TOTAL_PAGADO,Standard)]", montoTotalPago);
                    impCurrent = impCurrent.Replace("[Format(Total_Pagado,Standard)]", montoTotalPago);

                    impBlock.Append(impCurrent);
                    // The tax block is rendered once, not repeated per transfer.
                    htmlTemplate = htmlTemplate.Replace(matches[1].Value, impBlock.ToString());
                }
            }
        }

        // Limpie placeholders residuales para evitar impresos de tokens no usados.
        htmlTemplate = System.Text.RegularExpressions.Regex.Replace(htmlTemplate, @"\[.*?\]", "");

        return htmlTemplate;
    }

    private static string HtmlEncode(string? value)
    {
        // Null becomes an empty string, so a missing attribute never leaves its token in place.
        return WebUtility.HtmlEncode(value ?? "");
    }

    private string ParseDecimal(string? val, string format = "N2")
    {
        // A blank or missing value always returns "0.00", whatever format was asked for.
        if (string.IsNullOrWhiteSpace(val)) return "0.00";
        // Parsing and formatting follow the current culture; text that does not parse is returned
        // unchanged, so it still reaches the page.
        if (decimal.TryParse(val, out var d)) return d.ToString(format);
        return val;
    }

    private async Task<byte[]> GenerarPdfDesdeHtmlAsync(string htmlContent)
    {
        // A new Playwright driver and browser are started for every PDF and disposed when the
        // method returns; LaunchAsync throws if the Chromium build is not installed.
        using var playwright = await Playwright.CreateAsync();
        await using var browser = await playwright.Chromium.LaunchAsync(new BrowserTypeLaunchOptions { Headless = true });
        var context = await browser.NewContextAsync();
        var page = await context.NewPageAsync();

        // Waiting for network idle lets external images such as the QR code load before the page
        // is printed.
        await page.SetContentAsync(htmlContent, new PageSetContentOptions { WaitUntil = WaitUntilState.NetworkIdle });
        
        // The page prints at A4 with 40px margins on every side, and PrintBackground keeps CSS
        // background colours and images in the PDF.
        var pdfBytes = await page.PdfAsync(new PagePdfOptions
        {
            Format = "A4",
            Margin = new Margin { Top = "40px", Bottom = "40px", Left = "40px", Right = "40px" },
            PrintBackground = true
        });

        return pdfBytes;
    }
}
