/*
 * Produces PDF bytes from an HTML string, first with an in-process Playwright Chromium and, if
 * that is unavailable or throws, by launching an installed Edge or Chrome to print a temporary
 * file. PdfOpciones supplies page size, orientation, background and margins, and its Etiqueta tags
 * every log line and the temporary file names. During the Playwright render every request goes
 * through EsUrlPermitidaAsync before it is allowed. Failures are logged and come back as a null
 * result rather than an exception.
 */
using System.Diagnostics;
using System.Net;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Services
{
    public class HtmlToPdfService : IHtmlToPdf
    {
        private readonly ILogger<HtmlToPdfService> logger;

        /// <summary>
        /// BuscarBrowserEnFallback probes these in order, so 64-bit Edge wins over 32-bit Edge, and
        /// Chrome is used only when neither Edge path exists.
        /// </summary>
        private static readonly string[] BrowserPaths = new[]
        {
            @"C:\Program Files\Microsoft\Edge\Application\msedge.exe",
            @"C:\Program Files (x86)\Microsoft\Edge\Application\msedge.exe",
            @"C:\Program Files\Google\Chrome\Application\chrome.exe"
        };

        public HtmlToPdfService(ILogger<HtmlToPdfService> logger)
        {
            this.logger = logger;
        }

        /// <summary>
        /// When Playwright is not available, each read of this property probes the file system for
        /// the fallback browsers.
        /// </summary>
        public bool ServidorDisponible => PlaywrightSupport.DriverPresente || BuscarBrowserEnFallback() != null;

        public async Task<byte[]?> RenderAsync(string html, PdfOpciones? opts = null)
        {
            // Blank or whitespace-only HTML yields null without starting any browser.
            if (string.IsNullOrWhiteSpace(html))
                return null;

            opts ??= new PdfOpciones();

            // Any exception in this block is logged and control drops to the CLI fallback, so a
            // broken Playwright setup can still produce a PDF when a local browser exists.
            if (PlaywrightSupport.DriverPresente)
            {
                try
                {
                    PlaywrightSupport.Configurar();
                    using var playwright = await Microsoft.Playwright.Playwright.CreateAsync();

                    await using var browser = await playwright.Chromium.LaunchAsync(new Microsoft.Playwright.BrowserTypeLaunchOptions
                    {
                        Headless = true
                    });

                    var context = await browser.NewContextAsync(new Microsoft.Playwright.BrowserNewContextOptions
                    {
                        JavaScriptEnabled = false
                    });

                    // This is registered on the context before the page is created, so every
                    // request the page makes, including images and stylesheets, passes the URL
                    // check. Blocked requests are aborted and logged with the URL cut to 80
                    // characters.
                    await context.RouteAsync("**/*", async route =>
                    {
                        if (await EsUrlPermitidaAsync(route.Request.Url))
                            await route.ContinueAsync();
                        else
                        {
                            logger.LogWarning("Playwright PDF {Etiqueta} bloqueó recurso: {Url}", opts.Etiqueta, SanitizarUrl(route.Request.Url));
                            await route.AbortAsync();
                        }
                    });

                    var page = await context.NewPageAsync();
                    // Waiting for network idle lets the permitted resources finish loading before
                    // printing.
                    await page.SetContentAsync(html, new Microsoft.Playwright.PageSetContentOptions
                    {
                        WaitUntil = Microsoft.Playwright.WaitUntilState.NetworkIdle
                    });

                    // Formato and the margin strings go to Playwright as given; only the CLI path
                    // normalizes them.
                    return await page.PdfAsync(new Microsoft.Playwright.PagePdfOptions
                    {
                        Format = opts.Formato,
                        Landscape = opts.Horizontal,
                        PrintBackground = opts.ImprimirFondo,
                        Margin = new Microsoft.Playwright.Margin
                        {
                            Top = opts.MargenTop,
                            Bottom = opts.MargenBottom,
                            Left = opts.MargenLeft,
                            Right = opts.MargenRight
                        }
                    });
                }
                catch (Exception ex)
                {
                    logger.LogError(ex, "Error Playwright API para {Etiqueta}", opts.Etiqueta);
                }
            }

            return EjecutarFallbackCli(html, opts);
        }

        private byte[]? EjecutarFallbackCli(string html, PdfOpciones opts)
        {
            try
            {
                var browserPath = BuscarBrowserEnFallback();
                if (string.IsNullOrWhiteSpace(browserPath))
                {
                    logger.LogWarning("No se encontró un navegador disponible para PDF en {Etiqueta}", opts.Etiqueta);
                    return null;
                }

                var tempDir = Path.GetTempPath();
                // The HTML and PDF files get separate GUIDs, so concurrent renders with the same
                // Etiqueta never share paths.
                var htmlPath = Path.Combine(tempDir, $"enlace_pdf_{opts.Etiqueta}_{Guid.NewGuid():N}.html");
                var pdfPath = Path.Combine(tempDir, $"enlace_pdf_{opts.Etiqueta}_{Guid.NewGuid():N}.pdf");

                File.WriteAllText(htmlPath, AplicarPoliticaRecursos(html), System.Text.Encoding.UTF8);

                try
                {
                    // When Horizontal is false, the orientation part is an empty string and leaves
                    // only extra spaces. The format goes through NormalizarFormato and each margin
                    // through NormalizarDimension.
                    var arguments =
                        $"--headless --disable-gpu --virtual-time-budget=5000 --paper-format={NormalizarFormato(opts.Formato)}" +
                        $" {(opts.Horizontal ? "--paper-orientation=landscape" : "")}" +
                        $" --paper-margin-top={NormalizarDimension(opts.MargenTop)}" +
                        $" --paper-margin-bottom={NormalizarDimension(opts.MargenBottom)}" +
                        $" --paper-margin-left={NormalizarDimension(opts.MargenLeft)}" +
                        $" --paper-margin-right={NormalizarDimension(opts.MargenRight)} " +
                        $"\"{htmlPath}\" --print-to-pdf=\"{pdfPath}\"";

                    using var process = Process.Start(new ProcessStartInfo
                    {
                        FileName = browserPath,
                        Arguments = arguments,
                        UseShellExecute = false,
                        CreateNoWindow = true,
                        RedirectStandardError = true,
                        RedirectStandardOutput = true
                    });

                    if (process == null)
                        return null;

                    // This waits at most 120000 ms. Success is judged only by a non-empty PDF file
                    // existing afterwards, not by the exit code.
                    process.WaitForExit(120000);

                    if (File.Exists(pdfPath))
                    {
                        var bytes = File.ReadAllBytes(pdfPath);
                        if (bytes.Length > 0)
                        {
                            logger.LogInformation("PDF generado mediante fallback CLI para {Etiqueta} ({Bytes} bytes)", opts.Etiqueta, bytes.Length);
                            return bytes;
                        }
                    }
                }
                finally
                {
                    // Both temporary files are deleted on every outcome, including success,
                    // because the bytes are already in memory. Deletion errors are ignored.
                    try { File.Delete(htmlPath); } catch { }
                    try { File.Delete(pdfPath); } catch { }
                }
            }
            catch (Exception ex)
            {
                logger.LogError(ex, "Error generando PDF con fallback para {Etiqueta}", opts.Etiqueta);
            }

            return null;
        }

        internal static async Task<bool> EsUrlPermitidaAsync(string url)
        {
            // Inline data:, about:blank and blob: URLs are admitted without any host check.
            if (string.IsNullOrWhiteSpace(url)) return false;
            if (url.StartsWith("data:", StringComparison.OrdinalIgnoreCase) ||
                url.StartsWith("about:blank", StringComparison.OrdinalIgnoreCase) ||
                url.StartsWith("blob:", StringComparison.OrdinalIgnoreCase))
                return true;

            // Relative URLs and any scheme other than http or https, such as file:, are refused.
            if (!Uri.TryCreate(url, UriKind.Absolute, out var uri))
                return false;

            if (!uri.Scheme.Equals(Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) &&
                !uri.Scheme.Equals(Uri.UriSchemeHttp, StringComparison.OrdinalIgnoreCase))
                return false;

            try
            {
                IPAddress[] addresses;
                // An IP-literal host is checked as it is; otherwise the name is resolved. The URL
                // is admitted only if at least one address comes back and IsBlockedIp flags none
                // of them. A DNS failure or any other exception counts as a refusal.
                if (IPAddress.TryParse(uri.Host, out var ip))
                    addresses = [ip];
                else
                    addresses = await Dns.GetHostAddressesAsync(uri.Host);

                return addresses.Length > 0 && !addresses.Any(Modulos.Crm.Servicios.Webhooks.WebhookSsrfGuard.IsBlockedIp);
            }
            catch { return false; }
        }

        private static string AplicarPoliticaRecursos(string html)
        {
            // Only inline content and origins that pass EsUrlPermitidaAsync may be loaded by the CLI browser.
            var revisados = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            var origenes = new List<string>();
            foreach (Match m in Regex.Matches(html, @"https?://[^\s""'()<>]+", RegexOptions.IgnoreCase))
            {
                if (!Uri.TryCreate(m.Value, UriKind.Absolute, out var uri))
                    continue;
                var origen = uri.GetLeftPart(UriPartial.Authority);
                if (revisados.Add(origen) && EsUrlPermitidaAsync(origen).GetAwaiter().GetResult())
                    origenes.Add(origen);
            }

            var fuentes = string.Join(" ", origenes.Prepend("data: blob:"));
            var meta = $"<meta http-equiv=\"Content-Security-Policy\" content=\"default-src 'none'; style-src 'unsafe-inline' {fuentes}; img-src {fuentes}; font-src {fuentes}\">";
            var head = Regex.Match(html, @"<head\b[^>]*>", RegexOptions.IgnoreCase);
            if (head.Success)
                return html.Insert(head.Index + head.Length, meta);
            var doctype = Regex.Match(html, @"<!doctype[^>]*>", RegexOptions.IgnoreCase);
            return doctype.Success ? html.Insert(doctype.Index + doctype.Length, meta) : meta + html;
        }

        private static string? BuscarBrowserEnFallback()
        {
            return BrowserPaths.FirstOrDefault(File.Exists);
        }

        private static string NormalizarFormato(string formato)
        {
            // Only A4, Letter, A3 and Legal pass. They are matched ignoring case and returned
            // trimmed in the caller's casing; anything else, including null, becomes "A4".
            var f = (formato ?? "").Trim();
            if (f.Equals("A4", StringComparison.OrdinalIgnoreCase) ||
                f.Equals("Letter", StringComparison.OrdinalIgnoreCase) ||
                f.Equals("A3", StringComparison.OrdinalIgnoreCase) ||
                f.Equals("Legal", StringComparison.OrdinalIgnoreCase))
            {
                return f;
            }

            return "A4";
        }

        private static string NormalizarDimension(string valor)
        {
            var v = (valor ?? "").Trim();
            // The leading run of digits and dots is parsed, and the suffix picks the conversion to
            // 96-per-inch units. For example, "10mm" gives 10 × 96 / 25.4 = 37.795…, printed as
            // "37.8"; "12pt" gives 16; "px" or no suffix keep the value. A leading sign leaves
            // nothing to parse, so "-5mm" yields "0".
            if (!double.TryParse(new string(v.TakeWhile(c => char.IsDigit(c) || c == '.').ToArray()),
                System.Globalization.NumberStyles.Float,
                System.Globalization.CultureInfo.InvariantCulture,
                out var num))
            {
                return "0";
            }

            if (v.EndsWith("mm", StringComparison.OrdinalIgnoreCase))
                num = num * 96.0 / 25.4;
            else if (v.EndsWith("pt", StringComparison.OrdinalIgnoreCase))
                num *= 4.0 / 3.0;
            else if (v.EndsWith("px", StringComparison.OrdinalIgnoreCase))
                num *= 96.0 / 96.0;

            return num.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture);
        }

        private static string SanitizarUrl(string url)
        {
            // This is used only for logging: a URL longer than 80 characters keeps its first 80
            // characters plus "...".
            return url.Length <= 80 ? url : url.Substring(0, 80) + "...";
        }
    }
}
