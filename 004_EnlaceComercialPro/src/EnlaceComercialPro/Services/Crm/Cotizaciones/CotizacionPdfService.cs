/*
 * Builds the HTML of a quote and prints it to PDF with headless Chromium. RenderHtmlAsync loads
 * the header and lines from the repository and computes subtotal, VAT and total. It then
 * HTML-encodes the text fields and fills a Scriban template read from disk or, failing that, the
 * embedded copy. GenerarPdfAsync calls RenderHtmlAsync and hands the markup to a new Playwright
 * browser on each call. It returns null when the quote is missing, the template has parse errors
 * or Playwright throws; the last two cases are logged.
 */
using System.Net;
using EnlaceComercialPro.Models.Crm;
using Microsoft.Playwright;
using Scriban;
using Scriban.Runtime;

namespace EnlaceComercialPro.Services.Crm.Cotizaciones
{
    /// <summary>
    /// Genera el PDF de una cotización renderizando HTML+CSS con Chromium (Playwright).
    ///
    /// La plantilla (sintaxis Scriban, {{ var }}) se lee de disco si existe, lo que permite
    /// cambiar el diseño del PDF tocando solo markup y CSS, sin recompilar la app.
    /// Si no existe o no se puede leer, se usa la plantilla embebida.
    /// </summary>
    public class CotizacionPdfService : ICotizacionPdfService
    {
        /// <summary>
        /// Supplies the header and lines; _config supplies only the issuing company name, and
        /// _logger records template and Playwright errors.
        /// </summary>
        private readonly ICotizacionesRepository _repo;
        private readonly IConfiguration _config;
        private readonly ILogger<CotizacionPdfService> _logger;

        // Plantilla embebida como respaldo: se usa si la plantilla en disco no existe
        // o no se puede leer.
        private const string PlantillaEmbebida = @"<!DOCTYPE html>
<html lang='es'>
<head>
<meta charset='utf-8'>
<title>Cotización {{ folio }}</title>
<style>
  body { font-family: 'Segoe UI', Roboto, Arial, sans-serif; color: #1e293b; font-size: 11pt; margin: 0; background: #fff; }
  .header { display: flex; justify-content: space-between; align-items: flex-start; border-bottom: 3px solid #1e3a8a; padding-bottom: 14px; margin-bottom: 22px; }
  .brand img { max-height: 64px; }
  .brand .empresa { font-size: 14pt; font-weight: 700; color: #1e3a8a; margin-top: 6px; }
  .brand small { display: block; font-size: 9pt; color: #64748b; }
  .meta { text-align: right; font-size: 10pt; }
  .meta .folio { font-size: 16pt; font-weight: 800; color: #2563eb; }
  .meta .row { margin-top: 4px; }
  .meta .row .label { color: #64748b; margin-right: 6px; }
  .client { background: #f8fafc; border-left: 4px solid #2563eb; padding: 14px 18px; margin-bottom: 22px; }
  .client .titulo { font-size: 9pt; color: #64748b; text-transform: uppercase; letter-spacing: 0.05em; margin-bottom: 4px; }
  .client .nombre { font-size: 13pt; font-weight: 600; color: #b91c1c; }
  .client .empresa { font-size: 10pt; color: #475569; }
  table.partidas { width: 100%; border-collapse: collapse; margin-bottom: 22px; }
  table.partidas thead th { background: #1e3a8a; color: #f8fafc; text-align: left; padding: 10px 12px; font-size: 10pt; font-weight: 600; }
  table.partidas tbody td { padding: 8px 12px; border-bottom: 1px solid #e2e8f0; font-size: 10pt; vertical-align: top; }
  table.partidas tbody tr:nth-child(even) td { background: #f8fafc; }
  .num { text-align: right; }
  .totales { width: 320px; margin-left: auto; }
  .totales .row { display: flex; justify-content: space-between; padding: 6px 12px; font-size: 11pt; }
  .totales .row.subtotal { color: #64748b; }
  .totales .row.total { background: #1e3a8a; color: #fff; font-size: 13pt; font-weight: 700; border-radius: 6px; padding: 12px; margin-top: 8px; }
  .notas { background: #fff7ed; border: 1px solid #fed7aa; border-radius: 6px; padding: 12px 14px; margin: 22px 0; font-size: 10pt; }
  .notas .titulo { font-weight: 700; color: #c2410c; margin-bottom: 4px; }
  .footer { color: #94a3b8; font-size: 9pt; text-align: center; padding-top: 14px; border-top: 1px solid #e2e8f0; margin-top: 24px; }
  .firma { margin-top: 56px; display: flex; justify-content: space-around; font-size: 9pt; color: #475569; }
  .firma .linea { border-top: 1px solid #1e293b; padding-top: 6px; width: 220px; text-align: center; }
</style>
</head>
<body>
  <div class='header'>
    <div class='brand'>
      <img src='{{ logo_url }}' alt='Logo' onerror=""this.style.display='none'""/>
      <div class='empresa'>{{ empresa_emisora }}</div>
      <small>Cotización formal</small>
    </div>
    <div class='meta'>
      <div class='folio'>{{ folio }}</div>
      <div class='row'><span class='label'>Fecha:</span>{{ fecha }}</div>
      <div class='row'><span class='label'>Vigencia:</span>{{ vigencia_dias }} días</div>
      {{ if creado_por != '' }}<div class='row'><span class='label'>Atiende:</span>{{ creado_por }}</div>{{ end }}
    </div>
  </div>

  <div class='client'>
    <div class='titulo'>Cliente</div>
    <div class='nombre'>{{ cliente }}</div>
    {{ if empresa_cliente != '' }}<div class='empresa'>{{ empresa_cliente }}</div>{{ end }}
  </div>

  <table class='partidas'>
    <thead>
      <tr>
        <th style='width: 4%'>#</th>
        <th style='width: 12%'>Código</th>
        <th>Descripción</th>
        <th class='num' style='width: 8%'>Cant.</th>
        <th class='num' style='width: 14%'>P. Unitario</th>
        <th class='num' style='width: 14%'>Subtotal</th>
      </tr>
    </thead>
    <tbody>
      {{ for p in partidas }}
      <tr>
        <td>{{ p.fila }}</td>
        <td>{{ p.codigo }}</td>
        <td>{{ p.descripcion }}</td>
        <td class='num'>{{ p.cantidad | math.format '0.##' }}</td>
        <td class='num'>${{ p.precio_unitario | math.format 'N2' }}</td>
        <td class='num'>${{ p.subtotal | math.format 'N2' }}</td>
      </tr>
      {{ end }}
    </tbody>
  </table>

  <div class='totales'>
    <div class='row subtotal'><span>Subtotal:</span><span>${{ subtotal | math.format 'N2' }}</span></div>
    <div class='row subtotal'><span>IVA 16%:</span><span>${{ iva | math.format 'N2' }}</span></div>
    <div class='row total'><span>TOTAL MXN:</span><span>${{ total | math.format 'N2' }}</span></div>
  </div>

  {{ if notas != '' }}
  <div class='notas'>
    <div class='titulo'>Notas / Términos</div>
    <div>{{ notas }}</div>
  </div>
  {{ end }}

  <div class='firma'>
    <div class='linea'>Firma del cliente</div>
    <div class='linea'>Firma del proveedor</div>
  </div>

  <div class='footer'>Documento generado por Enlace Comercial Pro · {{ empresa_emisora }}</div>
</body>
</html>";

        public CotizacionPdfService(
            ICotizacionesRepository repo,
            IConfiguration config,
            ILogger<CotizacionPdfService> logger)
        {
            _repo = repo;
            _config = config;
            _logger = logger;
        }

        /// <summary>
        /// Returns null when the quote does not exist or the template fails to parse; otherwise
        /// returns the complete HTML document as text.
        /// </summary>
        public async Task<string?> RenderHtmlAsync(int idCotizacion)
        {
            var detalle = await _repo.GetDetalleAsync(idCotizacion);
            if (detalle == null) return null;

            var c = detalle.Cabecera;
            // The subtotal sums the stored line subtotals, and VAT is 16% of it rounded to two
            // decimals. For example, lines of 100.00 and 250.50 give 350.50 and VAT 56.08. If the
            // stored ImporteTotal is zero or negative, the total is 406.58; a positive stored
            // ImporteTotal is shown unchanged as the total.
            var subtotal = detalle.Partidas.Sum(p => p.Subtotal);
            var iva = Math.Round(subtotal * 0.16m, 2);
            var total = c.ImporteTotal > 0 ? c.ImporteTotal : subtotal + iva;

            // Scriban writes values without HTML escaping, so every text field is encoded here,
            // while numbers are passed raw and formatted by the template. Property names must
            // match the template's {{ }} variables exactly. The logo is embedded as a data URI when
            // its file is found; otherwise the relative URL gets a tick suffix so a cached copy is
            // not reused. A quote with no FolioWeb shows
            // COT- plus the id padded to five digits, e.g. 7 gives COT-00007.
            var modelo = new
            {
                empresa_emisora = WebUtility.HtmlEncode(_config["AppSettings:EmpresaNombre"] ?? "DISTRIBUIDORA DEMO"),
                logo_url = ObtenerLogoUrl(),
                folio = WebUtility.HtmlEncode(c.FolioWeb ?? $"COT-{c.IdCotizacion:D5}"),
                fecha = c.FechaCreacion.ToString("dd/MM/yyyy"),
                vigencia_dias = c.VigenciaDias,
                cliente = WebUtility.HtmlEncode(c.ProspectoNombre ?? ""),
                empresa_cliente = WebUtility.HtmlEncode(c.ProspectoEmpresa ?? ""),
                creado_por = WebUtility.HtmlEncode(c.CreadoPor ?? ""),
                notas = WebUtility.HtmlEncode(c.NotasAdicionales ?? ""),
                subtotal = subtotal,
                iva = iva,
                total = total,
                partidas = detalle.Partidas.Select((p, i) => new
                {
                    fila = i + 1,
                    codigo = WebUtility.HtmlEncode(p.CodigoProducto ?? ""),
                    descripcion = WebUtility.HtmlEncode(p.Descripcion ?? ""),
                    cantidad = p.Cantidad,
                    precio_unitario = p.PrecioUnitario,
                    subtotal = p.Subtotal
                }).ToList()
            };

            // The template is read and parsed on every call, so an edited file on disk takes
            // effect on the next render without restarting.
            var plantilla = await LeerPlantillaAsync();
            var tpl = Template.Parse(plantilla);
            // A parse error stops rendering: the messages are logged on one line joined by " | ",
            // and the null result makes GenerarPdfAsync return null too.
            if (tpl.HasErrors)
            {
                _logger.LogError("Errores en plantilla Cotizacion.html: {Msgs}", string.Join(" | ", tpl.Messages));
                return null;
            }

            // Scriban convierte PascalCase a snake_case por defecto; se deshabilita para que
            // las propiedades del modelo (empresa_emisora, subtotal...) coincidan tal cual con la plantilla.
            return await tpl.RenderAsync(modelo, member => member.Name);
        }

        /// <summary>
        /// Returns the PDF bytes, or null if no HTML was produced or if starting Playwright,
        /// launching Chromium or printing throws.
        /// </summary>
        public async Task<byte[]?> GenerarPdfAsync(int idCotizacion)
        {
            var html = await RenderHtmlAsync(idCotizacion);
            // An empty rendered string is treated the same as a missing quote, so no browser is
            // started for it.
            if (string.IsNullOrEmpty(html)) return null;

            try
            {
                // Each call starts its own Playwright driver and Chromium process. The using
                // declarations close both when the method exits, including when an exception is
                // caught below.
                using var playwright = await Playwright.CreateAsync();
                await using var browser = await playwright.Chromium.LaunchAsync(new BrowserTypeLaunchOptions
                {
                    Headless = true
                });

                var page = await (await browser.NewContextAsync()).NewPageAsync();
                // NetworkIdle makes SetContentAsync wait until outstanding requests, such as a
                // logo loaded by URL, have settled before the page is printed.
                await page.SetContentAsync(html, new PageSetContentOptions { WaitUntil = WaitUntilState.NetworkIdle });

                // PrintBackground is required for the template's background colors to reach the
                // PDF: the table header, the total row and the notes box. The page uses Letter
                // size with 18 mm top and bottom margins and 14 mm side margins.
                return await page.PdfAsync(new PagePdfOptions
                {
                    Format = "Letter",
                    PrintBackground = true,
                    Margin = new Margin { Top = "18mm", Bottom = "18mm", Left = "14mm", Right = "14mm" }
                });
            }
            catch (Exception ex)
            {
                // The exception is logged with the quote id, and the caller only sees null.
                _logger.LogError(ex, "Fallo Playwright generando PDF cotización {Id}", idCotizacion);
                return null;
            }
        }

        /// <summary>
        /// Lee la plantilla desde C:\EnlaceComercialPro\Plantillas\Cotizacion.html si existe.
        /// Si no existe o no se puede leer, cae a la plantilla embebida.
        /// </summary>
        private async Task<string> LeerPlantillaAsync()
        {
            // The path is fixed in code rather than read from configuration, and it is checked
            // again on every render.
            var rutaPlantilla = @"C:\EnlaceComercialPro\Plantillas\Cotizacion.html";

            // A file that exists but cannot be read is logged as a warning and replaced by the
            // embedded template; it does not stop the render.
            if (System.IO.File.Exists(rutaPlantilla))
            {
                try
                {
                    return await System.IO.File.ReadAllTextAsync(rutaPlantilla);
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "Plantilla en disco no se pudo leer, uso embebida.");
                }
            }

            return PlantillaEmbebida;
        }

        /// <summary>
        /// Looks for the logo under wwwroot/img relative to the process's current directory. When
        /// found, the whole PNG is read on every call and inlined as base64, so the HTML shows it
        /// without any request.
        /// </summary>
        private static string ObtenerLogoUrl()
        {
            var rutaLogo = System.IO.Path.Combine(System.IO.Directory.GetCurrentDirectory(), "wwwroot", "img", "logo_empresa.png");
            if (System.IO.File.Exists(rutaLogo))
            {
                return "data:image/png;base64," + Convert.ToBase64String(System.IO.File.ReadAllBytes(rutaLogo));
            }
            // If this URL does not load, the template's onerror handler hides the image rather
            // than showing a broken icon.
            return "/img/logo_empresa.png?v=" + DateTime.UtcNow.Ticks;
        }
    }
}
