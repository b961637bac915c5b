/*
 * Builds a printable invoice or payment receipt from CFDI XML by reading an HTML template from
 * disk and replacing brace-delimited tokens in it with values pulled from the XML. It can then
 * render the filled page to PDF. GenerarFacturaPdfAsync runs MapearXmlAHtmlAsync and then
 * RenderPlaywrightPdfAsync, while the HTML methods stop after mapping. The template path is fixed
 * at construction. The logo override and extra tokens are instance state that is set beforehand
 * and read by every later mapping on the same instance. The amount in words comes from
 * GenerarImporteTexto, which chains NumeroLetras and NumeroLetras2.
 */
using System.Xml.Linq;
using Microsoft.Playwright;

namespace EnlaceComercialPro.Services;

/// <summary>
/// The setters change fields that mapping reads, so concurrent calls on one instance with different
/// logos or tokens see whichever values were set last.
/// </summary>
public class PdfGeneratorService
{
    /// <summary>
    /// The template is read fresh from disk on every mapping call, and its existence is checked
    /// only when mapping starts.
    /// </summary>
    private readonly string _templatePath;
    /// <summary>
    /// When this points to an existing file, its bytes become the data URI for {IMG_LOGO_SRC}; null
    /// or a missing path leaves that token empty.
    /// </summary>
    private string? _logoPathOverride;
    /// <summary>
    /// Literal text and replacement pairs applied to the raw template before any XML field; null
    /// skips that step.
    /// </summary>
    private IDictionary<string, string>? _extraTokens;

    public PdfGeneratorService(string templatePath)
    {
        _templatePath = templatePath;
    }

    /// <summary>
    /// Permite inyectar un logo distinto al del CFDI (ej. logo personalizado de la razón social que emite).
    /// </summary>
    public void SetLogoOverride(string? logoPath)
    {
        // Only stores the path; the file is read at mapping time, and a failure to read it is
        // ignored there.
        _logoPathOverride = logoPath;
    }

    /// <summary>
    /// Tokens extra que se aplican sobre la plantilla antes del mapeo del XML.
    /// </summary>
    public void SetExtraTokens(IDictionary<string, string>? tokens)
    {
        // Keeps the dictionary reference itself, so it stays in effect for every later mapping on
        // this instance until it is replaced or set to null.
        _extraTokens = tokens;
    }

    /// <summary>
    /// Genera el PDF completo de la factura usando Playwright y la plantilla HTML.
    /// </summary>
    public async Task<byte[]> GenerarFacturaPdfAsync(string xmlContent)
    {
        // 1. Mapear XML a HTML
        var htmlContent = await MapearXmlAHtmlAsync(xmlContent);

        // 2. Convertir HTML a PDF con Playwright Headless
        var pdfBytes = await RenderPlaywrightPdfAsync(htmlContent);
        
        return pdfBytes;
    }

    /// <summary>
    /// Returns the filled HTML without launching a browser, using whatever extra tokens and logo
    /// were set earlier.
    /// </summary>
    public Task<string> GenerarFacturaHtmlAsync(string xmlContent)
    {
        return MapearXmlAHtmlAsync(xmlContent);
    }

    /// <summary>
    /// Variante que permite inyectar tokens extra antes del mapeo.
    /// </summary>
    public Task<string> GenerarFacturaHtmlAsync(string xmlContent, IDictionary<string, string> extraTokens)
    {
        // This overload leaves the tokens stored on the instance, so later calls to the
        // single-argument methods reuse them.
        SetExtraTokens(extraTokens);
        return MapearXmlAHtmlAsync(xmlContent);
    }

    /// <summary>
    /// Parses and formats with the current culture, so "1234.5" with N2 under en-US gives
    /// "1,234.50". Text that doesn't parse is returned HTML-escaped, and null gives an empty
    /// string.
    /// </summary>
    private string FormatDecimal(string? val, string format = "N2")
    {
        if (decimal.TryParse(val, out decimal dec))
            return dec.ToString(format);
        return EscapeHtml(val);
    }

    /// <summary>
    /// Escapes the five characters that matter in HTML text and quoted attributes. Ampersand is
    /// replaced first so the entities added after it aren't escaped a second time.
    /// </summary>
    private static string EscapeHtml(string? s)
    {
        if (string.IsNullOrEmpty(s)) return "";
        return s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("\"", "&quot;").Replace("'", "&#39;");
    }

    /// <summary>
    /// Unlike FormatDecimal, this parses with the invariant culture and any number style, so
    /// "1,234.565" is read as 1234.565; input that doesn't parse yields an empty string.
    /// </summary>
    private static string GenerarImporteTexto(string montoStr, string moneda)
    {
        if (!decimal.TryParse(montoStr,
            System.Globalization.NumberStyles.Any | System.Globalization.NumberStyles.AllowThousands,
            System.Globalization.CultureInfo.InvariantCulture,
            out var parsed))
            return "";

        // Splits the value into whole units and rounded cents. 1234.565 gives entero 1234 and 56.5
        // cents, rounded away from zero to 57. 0.999 gives 100 cents, which the carry turns into
        // entero 1 with 00 cents. For -5.25, entero is -5 and the absolute fraction gives 25
        // cents.
        long entero = (long)Math.Truncate(parsed);
        decimal fracExacta  = Math.Abs(parsed - entero);
        int fracCentavos    = (int)Math.Round((double)(fracExacta * 100M), 0, MidpointRounding.AwayFromZero);
        if (fracCentavos >= 100) { entero += 1; fracCentavos = 0; }

        // Codes starting with DOL or USD read DÓLARES, MXN reads PESOS, and anything else is printed as
        // given; an empty string stays empty because ?? only replaces null. The M.N. suffix is
        // appended except for dollars, so 1234.565 in MXN gives "MIL DOSCIENTOS TREINTA Y CUATRO PESOS 57/100
        // M.N.".
        var mon = (moneda ?? "MXN").ToUpperInvariant();
        string monTexto = mon.StartsWith("DOL") || mon.StartsWith("USD") ? "DÓLARES" : (mon.StartsWith("MXN") ? "PESOS" : mon);
        var letras = entero == 0 ? "CERO" : NumeroLetras(entero);
        return $"{letras} {monTexto} {fracCentavos:00}/100{(monTexto == "DÓLARES" ? "" : " M.N.")}";
    }

    /// <summary>
    /// Handles millions and thousands by recursing on the quotient and passes the remainder below
    /// 1000 to NumeroLetras2. For example, 2500000 yields "DOS MILLONES QUINIENTOS MIL". A quotient
    /// of exactly one becomes "UN MILLÓN" or "MIL" rather than "UN MIL", and negative input gets a
    /// MENOS prefix.
    /// </summary>
    private static string NumeroLetras(long n)
    {
        if (n == 0) return "CERO";
        if (n < 0) return "MENOS " + NumeroLetras(-n);
        string resultado = "";
        if (n >= 1000000)
        {
            long millones = n / 1000000;
            resultado += (millones == 1 ? "UN MILLÓN" : NumeroLetras(millones) + " MILLONES") + " ";
            n = n % 1000000;
        }
        if (n >= 1000)
        {
            long miles = n / 1000;
            resultado += (miles == 1 ? "MIL" : NumeroLetras(miles) + " MIL") + " ";
            n = n % 1000;
        }
        if (n > 0)
            resultado += NumeroLetras2(n);
        return resultado.Trim();
    }

    /// <summary>
    /// Spells 1 to 999: unidades covers 1–29 directly, decenas covers 30–90 joined with Y, and
    /// centenas covers the hundreds, with exactly 100 read as CIEN. For example, 134 gives "CIENTO
    /// TREINTA Y CUATRO", and 0 gives an empty string.
    /// </summary>
    private static string NumeroLetras2(long n)
    {
        // Index 1 holds the shortened form UN, so 31 reads "TREINTA Y UN", while 21000 reads
        // "VEINTIUNO MIL" through the VEINTIUNO entry.
        string[] unidades = { "", "UN", "DOS", "TRES", "CUATRO", "CINCO", "SEIS", "SIETE", "OCHO", "NUEVE", 
                              "DIEZ", "ONCE", "DOCE", "TRECE", "CATORCE", "QUINCE", "DIECISÉIS", "DIECISIETE", "DIECIOCHO", "DIECINUEVE", 
                              "VEINTE", "VEINTIUNO", "VEINTIDÓS", "VEINTITRÉS", "VEINTICUATRO", "VEINTICINCO", "VEINTISÉIS", "VEINTISIETE", "VEINTIOCHO", "VEINTINUEVE" };
        string[] decenas = { "", "", "", "TREINTA", "CUARENTA", "CINCUENTA", "SESENTA", "SETENTA", "OCHENTA", "NOVENTA" };
        string[] centenas = { "", "CIENTO", "DOSCIENTOS", "TRESCIENTOS", "CUATROCIENTOS", "QUINIENTOS", "SEISCIENTOS", "SETECIENTOS", "OCHOCIENTOS", "NOVECIENTOS" };

        string res = "";
        if (n >= 100)
        {
            res += (n == 100 ? "CIEN" : centenas[n / 100]) + " ";
            n %= 100;
        }
        if (n >= 30)
        {
            res += decenas[n / 10] + (n % 10 == 0 ? "" : $" Y {unidades[n % 10]}");
        }
        else if (n > 0)
        {
            res += unidades[n];
        }
        return res.Trim();
    }

    /// <summary>
    /// Starts a new Playwright driver and headless Chromium on every call and disposes both on
    /// return, which also closes the context and page created here.
    /// </summary>
    private async Task<byte[]> RenderPlaywrightPdfAsync(string htmlContent)
    {
        using var playwright = await Playwright.CreateAsync();
        await using var browser = await playwright.Chromium.LaunchAsync(new BrowserTypeLaunchOptions
        {
            Headless = true
        });

        var context = await browser.NewContextAsync();
        var page = await context.NewPageAsync();
        // NetworkIdle waits until no requests are in flight, so images and stylesheets the
        // template references are loaded before printing.
        await page.SetContentAsync(htmlContent, new PageSetContentOptions { WaitUntil = WaitUntilState.NetworkIdle });

        // A4 with zero margins leaves page spacing to the template's CSS. PrintBackground keeps
        // background colours and images that Chromium otherwise omits when printing.
        var pdfBytes = await page.PdfAsync(new PagePdfOptions
        {
            Format = "A4",
            Margin = new Margin { Top = "0mm", Bottom = "0mm", Left = "0mm", Right = "0mm" },
            PrintBackground = true
        });

        return pdfBytes;
    }

    /// <summary>
    /// Fills tokens by repeated ordinal, case-sensitive replacement over the whole template. A
    /// token missing from the template is a no-op, and a token that the branch taken doesn't handle
    /// stays in the output as written.
    /// </summary>
    private async Task<string> MapearXmlAHtmlAsync(string xmlContent)
    {
        // Null or empty XML and a missing template fail before any parsing; malformed XML then
        // throws from XDocument.Parse.
        if (string.IsNullOrEmpty(xmlContent)) throw new ArgumentException("XML vacío");
        if (!File.Exists(_templatePath)) throw new FileNotFoundException("Template HTML no encontrada: " + _templatePath);

        var doc = XDocument.Parse(xmlContent);
        
        XNamespace cfdi = "http://www.sat.gob.mx/cfd/4";
        // The version is chosen by a plain text search of the raw XML. If the version-3 namespace
        // URI appears anywhere, every cfdi lookup uses it; otherwise the version-4 namespace is
        // used. Elements in the other namespace are not found, and their tokens become empty.
        if (xmlContent.Contains("http://www.sat.gob.mx/cfd/3"))
            cfdi = "http://www.sat.gob.mx/cfd/3";

        XNamespace tfd = "http://www.sat.gob.mx/TimbreFiscalDigital";
        XNamespace pago10 = "http://www.sat.gob.mx/Pagos";
        XNamespace pago20 = "http://www.sat.gob.mx/Pagos20";

        var comprobante = doc.Root;
        if (comprobante == null) throw new Exception("No es un XML CFDI válido");

        var emisor = comprobante.Element(cfdi + "Emisor");
        var receptor = comprobante.Element(cfdi + "Receptor");
        // The stamp sits inside Complemento; when either is absent, timbre is null and every
        // stamp-derived token below becomes empty.
        var timbre = comprobante.Element(cfdi + "Complemento")?.Element(tfd + "TimbreFiscalDigital");

        var htmlBase = await File.ReadAllTextAsync(_templatePath);

        // Tokens extra: se evalúan SOLO si el llamador los pasó en SetExtraTokens.
        htmlBase = PlantillaTokens.Aplicar(htmlBase, _extraTokens);
        // Extra tokens run before the XML fields, so an extra value that itself contains a token
        // such as {RFC-EMISOR} is filled by the later passes; their values are inserted without
        // EscapeHtml.
        if (_extraTokens != null)
        {
            foreach (var token in _extraTokens)
                htmlBase = htmlBase.Replace(token.Key, token.Value ?? "");
        }

        // =======================================================
        // INYECCIÓN DEL LOGO COMO IMAGEN EMBEBIDA
        // Prioridad 1: logo personalizado establecido con SetLogoOverride.
        // Prioridad 2: logo del propio CFDI (atributo `Logotipo`).
        // =======================================================
        string imgBase64Url = "";
        // The override only feeds {IMG_LOGO_SRC}; {IMG-URL} below always comes from the Logotipo
        // attribute, so a template can use either or both.
        if (!string.IsNullOrEmpty(_logoPathOverride) && File.Exists(_logoPathOverride))
        {
            try
            {
                var bytes  = await File.ReadAllBytesAsync(_logoPathOverride);
                var ext    = (Path.GetExtension(_logoPathOverride) ?? "").ToLowerInvariant().TrimStart('.');
                // The MIME type comes from the extension alone: jpg and jpeg map to image/jpeg,
                // webp maps to image/webp, and every other extension falls back to image/png.
                var mime   = ext == "jpg" || ext == "jpeg" ? "image/jpeg" : ext == "webp" ? "image/webp" : "image/png";
                imgBase64Url = $"data:{mime};base64,{Convert.ToBase64String(bytes)}";
            }
            catch { }
        }
        // Runs whether or not the override loaded, so the token becomes an empty string when there
        // is no logo or the read failed.
        htmlBase = htmlBase.Replace("{IMG_LOGO_SRC}", imgBase64Url);

        string logoBase64 = comprobante.Attribute("Logotipo")?.Value ?? "";
        if (!string.IsNullOrEmpty(logoBase64))
        {
            // Puede venir como "data:image/jpeg;base64,..." o solo el base64.
            string finalB64 = logoBase64;
            // Base64 without a data: prefix is treated as JPEG.
            if (!logoBase64.StartsWith("data:image"))
            {
                finalB64 = $"data:image/jpeg;base64,{logoBase64}";
            }

            htmlBase = htmlBase.Replace("{IMG-URL}", EscapeHtml(finalB64));
        }
        else
        {
            htmlBase = htmlBase.Replace("{IMG-URL}", "");
        }

        // Both {TIMBRE-FISCAL} and {FOLIO-FISCAL} receive the stamp UUID.
        htmlBase = htmlBase.Replace("{TIMBRE-FISCAL}", EscapeHtml(timbre?.Attribute("UUID")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{RFC-EMISOR}", EscapeHtml(emisor?.Attribute("Rfc")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{NOMBRE-EMISOR}", EscapeHtml(emisor?.Attribute("Nombre")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{RFC-RECEPTOR}", EscapeHtml(receptor?.Attribute("Rfc")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{RAZON-SOCIAL-RECEPTOR}", EscapeHtml(receptor?.Attribute("Nombre")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{LUGAR-EXPEDICION}", EscapeHtml(comprobante.Attribute("LugarExpedicion")?.Value ?? ""));

        htmlBase = htmlBase.Replace("{REGIMEN-FISCAL}", EscapeHtml(emisor?.Attribute("RegimenFiscal")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{FOLIO-FISCAL}", EscapeHtml(timbre?.Attribute("UUID")?.Value ?? ""));
        // {NO-CERTIFICADO-CSD} and {NO-CERTIFICADO-COMPROBANTE} both come from the root
        // NoCertificado attribute, while the SAT number comes from the stamp.
        htmlBase = htmlBase.Replace("{NO-CERTIFICADO-CSD}", EscapeHtml(comprobante.Attribute("NoCertificado")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{FECHA-CERTIFICACION}", EscapeHtml(timbre?.Attribute("FechaTimbrado")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{NO-CERTIFICADO-SAT}", EscapeHtml(timbre?.Attribute("NoCertificadoSAT")?.Value ?? ""));

        htmlBase = htmlBase.Replace("{NO-CERTIFICADO-COMPROBANTE}", EscapeHtml(comprobante.Attribute("NoCertificado")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{FECHA-EMISION}", EscapeHtml(comprobante.Attribute("Fecha")?.Value ?? ""));
        // Serie and Folio are joined with no separator, so Serie A and Folio 120 give A120; the
        // two tokens below give them individually.
        htmlBase = htmlBase.Replace("{FOLIO}", EscapeHtml($"{comprobante.Attribute("Serie")?.Value ?? ""}{comprobante.Attribute("Folio")?.Value ?? ""}"));

        // Para Serie y Folio sueltos en los "Comprobante de Recepción de Pago"
        htmlBase = htmlBase.Replace("{FOLIO-SERIE}", EscapeHtml(comprobante.Attribute("Serie")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{FOLIO-FOLIO}", EscapeHtml(comprobante.Attribute("Folio")?.Value ?? ""));

        var cfdiRel = comprobante.Element(cfdi + "CfdiRelacionados");
        // This token takes the UUID of the first CfdiRelacionado inside CfdiRelacionados.
        htmlBase = htmlBase.Replace("{FOLIO-FISCAL-RELACIONADO}", EscapeHtml(cfdiRel?.Element(cfdi + "CfdiRelacionado")?.Attribute("UUID")?.Value ?? ""));

        var moneda = comprobante.Attribute("Moneda")?.Value ?? "";
        // Total defaults to 0 when missing. A missing Moneda becomes an empty string here, so the
        // text has no currency word.
        htmlBase = htmlBase.Replace("{LEYENDA-IMPORTE-TEXTO}", EscapeHtml(GenerarImporteTexto(comprobante.Attribute("Total")?.Value ?? "0", moneda)));
        htmlBase = htmlBase.Replace("{MONEDA}", EscapeHtml(moneda));
        // A missing TipoCambio prints empty, because TryParse fails on null and EscapeHtml returns
        // an empty string.
        htmlBase = htmlBase.Replace("{TIPO-CAMBIO}", FormatDecimal(comprobante.Attribute("TipoCambio")?.Value, "N2"));
        htmlBase = htmlBase.Replace("{EMISOR-TEL}", EscapeHtml(emisor?.Attribute("Telefono")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{EMISOR-EMAIL}", EscapeHtml(emisor?.Attribute("Email")?.Value ?? ""));

        // Datos de Receptor usados en otras facturas
        htmlBase = htmlBase.Replace("{NUMREGIDTRIB}", EscapeHtml(receptor?.Attribute("NumRegIdTrib")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{RESIDENCIA-FISCAL}", EscapeHtml(receptor?.Attribute("ResidenciaFiscal")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{USO-CFDI-PUESTO}", EscapeHtml(receptor?.Attribute("UsoCFDI")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{USO-CFDI}", EscapeHtml(receptor?.Attribute("UsoCFDI")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{DOMICILIO-FISCAL}", EscapeHtml(receptor?.Attribute("DomicilioFiscalReceptor")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{REGIMEN-FISCAL-PUESTO}", EscapeHtml(receptor?.Attribute("RegimenFiscalReceptor")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{EXPORTACION}", EscapeHtml(comprobante.Attribute("Exportacion")?.Value ?? ""));
        
        // Always filled with an empty string.
        htmlBase = htmlBase.Replace("{ORDEN-CLIENTE}", EscapeHtml(""));

        // Tomar datos de tabla conceptos, etc
        var conceptosData = comprobante.Element(cfdi + "Conceptos");
        htmlBase = htmlBase.Replace("{SIMB-CURRENCY}", EscapeHtml(moneda));
        htmlBase = htmlBase.Replace("{TIPO-DE-CAMBIO}", FormatDecimal(comprobante.Attribute("TipoCambio")?.Value, "N2"));
        // Only the first transfer of the first Concepto is read.
        var tasaCuotaAttr = conceptosData?.Element(cfdi + "Concepto")?.Element(cfdi + "Impuestos")?.Element(cfdi + "Traslados")?.Element(cfdi + "Traslado")?.Attribute("TasaOCuota")?.Value;
        // The rate is scaled to a percentage, so TasaOCuota 0.160000 shows as 16.00 % in the
        // current culture. A negative rate shows 0.00 %, and a missing one shows 0 with no sign.
        // Non-numeric text makes decimal.Parse throw.
        htmlBase = htmlBase.Replace("{TASA-CUOTA}", (tasaCuotaAttr is null ? "0" : ((decimal.Parse(tasaCuotaAttr) * 100) >= 0 ? ((decimal.Parse(tasaCuotaAttr) * 100).ToString("N2") + " %") : "0.00 %")));

        // Joins the NoIdentificacion of every Concepto with <br>, using an empty string for any
        // that lack it. A missing Conceptos gives an empty string. A Conceptos element with no
        // Concepto children makes Aggregate throw on the empty sequence. The joined text is
        // escaped as a whole.
        string baseFinalPartidas = (conceptosData is not null ? System.Linq.Enumerable.Select(conceptosData.Elements(cfdi + "Concepto"), x => x.Attribute("NoIdentificacion")?.Value ?? "").Aggregate((a, b) => a + "<br>" + b) : null) ?? "";
        htmlBase = htmlBase.Replace("{PARTIDA-PRODUCTOS}", EscapeHtml(baseFinalPartidas));

        htmlBase = htmlBase.Replace("{CORRIENTE-TEXTO}", EscapeHtml(comprobante.Attribute("FormaPago")?.Value ?? ""));
        var montoValStr = comprobante.Attribute("Total")?.Value ?? "0";
        var monedaValx = comprobante.Attribute("Moneda")?.Value ?? "MXN";
        htmlBase = htmlBase.Replace("{LEYENDA-IMPORTE-TEXTO}", EscapeHtml(GenerarImporteTexto(montoValStr, monedaValx)));

        // Campos del complemento de pagos
        var pagosComp = comprobante.Element(cfdi + "Complemento");
        // Stays 1 unless a Pagos 2.0 complement is found.
        string parcialidadPago = "1";
        if (pagosComp is not null)
        {
            // Pagos 2.0 is tried first, and 1.0 is read only when no 2.0 Pagos element exists. If
            // Complemento has neither, no payment token is touched.
            var TPago20 = pagosComp.Element(pago20 + "Pagos");
            if (TPago20 is not null)
            {
                // Only the first Pago feeds the single-valued payment tokens.
                var trans0 = TPago20.Element(pago20 + "Pago");
                htmlBase = htmlBase.Replace("{PAGO-FECHA}", EscapeHtml(trans0?.Attribute("FechaPago")?.Value ?? ""));
                htmlBase = htmlBase.Replace("{PAGO-FORMA}", EscapeHtml(trans0?.Attribute("FormaDePagoP")?.Value ?? ""));
                htmlBase = htmlBase.Replace("{PAGO-MONEDA}", EscapeHtml(trans0?.Attribute("MonedaP")?.Value ?? ""));
                htmlBase = htmlBase.Replace("{PAGO-MONEDA-DOC}", EscapeHtml(""));
                htmlBase = htmlBase.Replace("{PAGO-MONTO}", FormatDecimal(trans0?.Attribute("Monto")?.Value, "N2"));
                htmlBase = htmlBase.Replace("{PAGO-TIPO-CAMBIO}", FormatDecimal(trans0?.Attribute("TipoCambioP")?.Value, "N6"));
                htmlBase = htmlBase.Replace("{PAGO-REFERENCIA}", EscapeHtml(trans0?.Attribute("NumOperacion")?.Value ?? ""));
                htmlBase = htmlBase.Replace("{PAGO-EMITIDO}", EscapeHtml(trans0?.Attribute("RfcEmisorCtaOrd")?.Value ?? ""));
                htmlBase = htmlBase.Replace("{PAGO-RECEPTOR}", EscapeHtml(trans0?.Attribute("RfcEmisorCtaBen")?.Value ?? ""));
                htmlBase = htmlBase.Replace("{PAGO-CTA-ORDENANTE}", EscapeHtml(trans0?.Attribute("CtaOrdenante")?.Value ?? ""));
                htmlBase = htmlBase.Replace("{PAGO-CTA-BENEFICIARIO}", EscapeHtml(trans0?.Attribute("CtaBeneficiario")?.Value ?? ""));

                // Folio, serie and paid amount come from the first related document only.
                var docRel0 = trans0?.Elements(pago20 + "DoctoRelacionado")?.FirstOrDefault();
                htmlBase = htmlBase.Replace("{PAGO-FOLIO}", EscapeHtml(docRel0?.Attribute("Folio")?.Value ?? ""));
                htmlBase = htmlBase.Replace("{PAGO-SERIE}", EscapeHtml(docRel0?.Attribute("Serie")?.Value ?? ""));
                htmlBase = htmlBase.Replace("{PAGO-IMPORTE}", FormatDecimal(docRel0?.Attribute("ImpPagado")?.Value, "N2"));

                string[] variables = { "{REL:PAGO-FOLIO}", "{REL:PAGO-SERIE}", "{REL:PAGO-TIPO-REL}", "{REL:PAGO-MONEDA-DOC}", "{REL:PAGO-DOC-PREV}", "{REL:PAGO-SALDO}" };
                // Each {REL:PAGO-…} token is renamed by dropping REL:PAGO-, so {REL:PAGO-SALDO}
                // becomes {SALDO}; the lower-case pattern never matches, because Replace compares
                // ordinally.
                foreach (var x in variables)
                {
                    htmlBase = htmlBase.Replace(x, x.Replace("REL:pago-", ""));
                    htmlBase = htmlBase.Replace(x, x.Replace("REL:PAGO-", ""));
                }

                var docRelArr = trans0?.Elements(pago20 + "DoctoRelacionado");
                // The folios of all related documents are joined with <br> and escaped as one
                // string; with no related documents, the result is an empty string.
                htmlBase = htmlBase.Replace("{PAGO-REL}", PdfGeneratorService.EscapeHtml(docRelArr != null ? System.String.Join("<br>", docRelArr.Select(x => x.Attribute("Folio")?.Value ?? "")) : ""));
                htmlBase = htmlBase.Replace("{PAGOREFERENCIAS}", FormatDecimal(trans0?.Attribute("Monto")?.Value, "N2"));

                // Determina la cantidad de pagos para parcialidad
                parcialidadPago = (docRelArr != null ? (docRelArr.Count() + 1).ToString() : "1");
            }
            else
            {
                var TPago10 = pagosComp.Element(pago10 + "Pagos");
                if (TPago10 is not null)
                {
                    // In the 1.0 branch, Serie, Folio, ImpPagado and NumParcialidad are read from
                    // the first DoctoRelacionado of the Pago, and {NO-PARCIALIDAD} keeps its default of 1.
                    var trans0 = TPago10.Element(pago10 + "Pago");
                    var docRel10 = trans0?.Element(pago10 + "DoctoRelacionado");
                    htmlBase = htmlBase.Replace("{PAGO-FECHA}", EscapeHtml(trans0?.Attribute("FechaPago")?.Value ?? ""));
                    htmlBase = htmlBase.Replace("{PAGO-FORMA}", EscapeHtml(trans0?.Attribute("FormaDePagoP")?.Value ?? ""));
                    htmlBase = htmlBase.Replace("{PAGO-MONEDA}", EscapeHtml(trans0?.Attribute("MonedaP")?.Value ?? ""));
                    htmlBase = htmlBase.Replace("{PAGO-MONTO}", FormatDecimal(trans0?.Attribute("Monto")?.Value, "N2"));
                    htmlBase = htmlBase.Replace("{PAGO-TIPO-CAMBIO}", FormatDecimal(trans0?.Attribute("TipoCambioP")?.Value, "N6"));
                    htmlBase = htmlBase.Replace("{PAGO-REFERENCIA}", EscapeHtml(trans0?.Attribute("NumOperacion")?.Value ?? ""));

                    var serie10 = EscapeHtml(docRel10?.Attribute("Serie")?.Value ?? "");
                    var folio10 = EscapeHtml(docRel10?.Attribute("Folio")?.Value ?? "");

                    // Both halves are already escaped, so they are joined directly: Serie B and
                    // Folio 45 give B45.
                    htmlBase = htmlBase.Replace("{PAGO-FOLIO}", serie10 + folio10);
                    htmlBase = htmlBase.Replace("{PAGO-IMPORTE}", FormatDecimal(docRel10?.Attribute("ImpPagado")?.Value));
                    htmlBase = htmlBase.Replace("{PAGO-PARCIALIDAD}", EscapeHtml(docRel10?.Attribute("NumParcialidad")?.Value ?? ""));
                }
            }
        }
        else
        {
            // With no Complemento at all, the payment tokens get fixed values: MXN for the
            // currency and 0.00 for the amounts.
            htmlBase = htmlBase.Replace("{PAGO-FECHA}", "");
            htmlBase = htmlBase.Replace("{PAGO-FORMA}", "");
            htmlBase = htmlBase.Replace("{PAGO-MONEDA}", "MXN");
            htmlBase = htmlBase.Replace("{PAGO-MONTO}", "0.00");
            htmlBase = htmlBase.Replace("{PAGO-TIPO-CAMBIO}", "0.00");
            htmlBase = htmlBase.Replace("{PAGO-REFERENCIA}", "");
        }

        // Inserted without escaping because it is always a digit string built in this method.
        htmlBase = htmlBase.Replace("{NO-PARCIALIDAD}", parcialidadPago);
        htmlBase = htmlBase.Replace("{RFC-PUESTO}", EscapeHtml(emisor?.Attribute("Rfc")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{RS-PUESTO}", EscapeHtml(emisor?.Attribute("Nombre")?.Value ?? ""));
        // {Folio} differs from {FOLIO} only by case, and Replace is case-sensitive, so it is
        // filled separately. The accent is written as an entity, so only the XML values pass
        // through EscapeHtml, giving for example (F&oacute;lio A120).
        htmlBase = htmlBase.Replace("{Folio}", "(F&oacute;lio " + EscapeHtml(comprobante.Attribute("Serie")?.Value ?? "") + EscapeHtml(comprobante.Attribute("Folio")?.Value ?? "") + ")");

        // --- RAZON SOCIAL EMISOR ---
        string rznombre = emisor?.Attribute("Nombre")?.Value ?? "";
        htmlBase = htmlBase.Replace("{RazonSocial}", EscapeHtml(rznombre));
        // Filled with fixed contact text rather than anything from the XML.
        htmlBase = htmlBase.Replace("{TelefonoContacto}", "(55) 5555 0100 | cobranza@facturacion.example");

        // Sellos y Cadenas
        htmlBase = htmlBase.Replace("{SELLO-CFD}", EscapeHtml(timbre?.Attribute("SelloCFD")?.Value ?? ""));
        htmlBase = htmlBase.Replace("{SELLO-SAT}", EscapeHtml(timbre?.Attribute("SelloSAT")?.Value ?? ""));

        var tfdVersion = timbre?.Attribute("Version")?.Value ?? "";
        // Builds a pipe-delimited string of the stamp's version, UUID, stamping date, provider RFC, CFD seal and
        // SAT certificate number between double pipes. The provider RFC field exists only in stamp
        // version 1.1. Absent attributes leave empty fields, so a missing stamp gives "||||||||".
        var rfcProvCertif = timbre?.Attribute("RfcProvCertif") is { } rpc ? $"{rpc.Value}|" : "";
        htmlBase = htmlBase.Replace("{CADENA-ORIGINAL-SAT}", EscapeHtml($"||{tfdVersion}|{timbre?.Attribute("UUID")?.Value}|{timbre?.Attribute("FechaTimbrado")?.Value}|{rfcProvCertif}{timbre?.Attribute("SelloCFD")?.Value}|{timbre?.Attribute("NoCertificadoSAT")?.Value}||"));

        // Montos Generales
        var subTotal = comprobante.Attribute("SubTotal")?.Value ?? "0.00";
        var descuento = comprobante.Attribute("Descuento")?.Value ?? "0.00";
        var total = comprobante.Attribute("Total")?.Value ?? "0.00";

        htmlBase = htmlBase.Replace("{IMPORTE-SUBTOTAL}", FormatDecimal(subTotal, "N2"));
        htmlBase = htmlBase.Replace("{IMPORTE-SUBTOTAL2}", FormatDecimal(subTotal, "N2"));
        htmlBase = htmlBase.Replace("{IMPORTE-DESCUENTOS}", FormatDecimal(descuento, "N2"));
        htmlBase = htmlBase.Replace("{IMPORTE-TOTAL}", FormatDecimal(total, "N2"));
        htmlBase = htmlBase.Replace("{IMPORTE-NETO}", FormatDecimal(total, "N2"));

        // Five running sums built from the root Impuestos summary, not from per-Concepto taxes;
        // they start at zero, so a document without Impuestos prints 0.00 for each.
        decimal objImpRetenidos0 = 0, objImpRetenidos2 = 0, objImpTrasladados0 = 0, objImpTrasladados16 = 0, objImpTrasladadosExentos = 0;

        var imp = comprobante.Element(cfdi + "Impuestos");
        // {IMPORTE-DESCUENTOS2} shows TotalImpuestosRetenidos and {IMPORTE-IVA} shows
        // TotalImpuestosTrasladados; missing attributes print empty.
        htmlBase = htmlBase.Replace("{IMPORTE-DESCUENTOS2}", FormatDecimal(imp?.Attribute("TotalImpuestosRetenidos")?.Value, "N2"));
        htmlBase = htmlBase.Replace("{IMPORTE-IVA}", FormatDecimal(imp?.Attribute("TotalImpuestosTrasladados")?.Value, "N2"));
        
        if(imp != null)
        {
            var retenidos = imp.Element(cfdi + "Retenciones");
            if (retenidos != null)
            {
                // Retentions are split by rate: zero, or a rate that fails to parse, adds to
                // objImpRetenidos0, and a positive rate adds to objImpRetenidos2. A negative rate
                // adds to neither. decimal.Parse throws on a non-numeric Importe.
                foreach (var ret in retenidos.Elements(cfdi + "Retencion"))
                {
                    var tasaStr = ret.Attribute("TasaOCuota")?.Value ?? "0";
                    decimal tasa = 0;
                    decimal.TryParse(tasaStr, out tasa);

                    if (tasa == 0)
                        objImpRetenidos0 += decimal.Parse(ret.Attribute("Importe")?.Value ?? "0");
                    if (tasa > 0)
                        objImpRetenidos2 += decimal.Parse(ret.Attribute("Importe")?.Value ?? "0");
                }
            }

            var traslados = imp.Element(cfdi + "Traslados");
            if (traslados != null)
            {
                // The three checks are independent, so a transfer adds its Importe to every bucket
                // whose test it passes. TasaOCuota 0.160000 lands in the 16 bucket because 0.16 ×
                // 100 = 16, and 0.000000 lands in the zero bucket. A missing TasaOCuota reads as
                // "0" and counts as a zero rate.
                foreach (var trasl in traslados.Elements(cfdi + "Traslado"))
                {
                    var tasaStr = trasl.Attribute("TasaOCuota")?.Value ?? "0";
                    decimal tasa = 0;
                    decimal.TryParse(tasaStr, out tasa);

                    if (tasaStr.EndsWith("0.00") || tasa == 0 || tasaStr.EndsWith("%0"))
                        objImpTrasladados0 += decimal.Parse(trasl.Attribute("Importe")?.Value ?? "0");
                    if (tasaStr.EndsWith("16.00") || (tasa * 100) == 16 || tasaStr.EndsWith("16 %"))
                        objImpTrasladados16 += decimal.Parse(trasl.Attribute("Importe")?.Value ?? "0");
                    if (tasaStr.EndsWith("Exento"))
                        objImpTrasladadosExentos += decimal.Parse(trasl.Attribute("Importe")?.Value ?? "0");
                }
            }
        }

        // The buckets map to tokens in order: CAL-TASA-0 and CAL-TASA-2 are the retention sums,
        // and CAL-TASA-3, CAL-TASA-4 and CAL-TASA-5 are the zero-rate, 16 and exempt transfer
        // sums.
        htmlBase = htmlBase.Replace("{CAL-TASA-0}", FormatDecimal(objImpRetenidos0.ToString(), "N2"));
        htmlBase = htmlBase.Replace("{CAL-TASA-2}", FormatDecimal(objImpRetenidos2.ToString(), "N2"));
        htmlBase = htmlBase.Replace("{CAL-TASA-3}", FormatDecimal(objImpTrasladados0.ToString(), "N2"));
        htmlBase = htmlBase.Replace("{CAL-TASA-4}", FormatDecimal(objImpTrasladados16.ToString(), "N2"));
        htmlBase = htmlBase.Replace("{CAL-TASA-5}", FormatDecimal(objImpTrasladadosExentos.ToString(), "N2"));

        // Desglose de Impuestos de la tabla inferior
        htmlBase = htmlBase.Replace("{TASA-EN-CUOTA}", "");
        htmlBase = htmlBase.Replace("{TASA2}", "");
        // A fixed label and blank cells for the lower tax table.
        htmlBase = htmlBase.Replace("{CAL_IMPORTE-IVA}", "I.V.A.");
        htmlBase = htmlBase.Replace("{CAL-IMPORTE-DESCUENTOS}", "");
        htmlBase = htmlBase.Replace("{CAL-IMPORTE-DESCUENTOS2}", "");
        // The retention sums are reused here, and {IVA} prints their total, so 10.00 and 5.50 give
        // 15.50.
        htmlBase = htmlBase.Replace("{EST-SERVDIGITALESI-RETENIDO}", FormatDecimal(objImpRetenidos0.ToString(), "N2"));
        htmlBase = htmlBase.Replace("{EST-SERVDIGITALESI}", FormatDecimal(objImpRetenidos2.ToString(), "N2"));
        // Always zero, formatted in the current culture.
        htmlBase = htmlBase.Replace("{ISH}", FormatDecimal("0.00", "N2"));
        htmlBase = htmlBase.Replace("{IVA}", FormatDecimal((objImpRetenidos0 + objImpRetenidos2).ToString(), "N2")); 

        // The mapped HTML is returned as is; GenerarFacturaPdfAsync passes it straight to the
        // browser.
        return htmlBase;
    }
}
