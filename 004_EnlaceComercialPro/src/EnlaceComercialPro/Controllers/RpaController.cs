/*
 * Exposes role-restricted endpoints that use Playwright to drive a visible Chromium window through
 * third-party web forms and report what the browser ended up showing. RpaWalmart walks the
 * retailer's invoice portal and takes one of two branches. In the first it downloads an issued PDF
 * to disk; in the second it fills the invoicing form and its dropdown steps. Either way it returns
 * a full-page PNG of the final page. RpaDescargaSat opens the SAT CFDI portal and builds a list of
 * step logs, each carrying a screenshot URL that TomarCapturaRobot writes under wwwroot/img/robot.
 * GuardarComprobanteSat parses a CFDI XML and stores its header and concept rows through Dapper,
 * using the connection string of the current company context.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Playwright;
using Microsoft.Data.SqlClient;
using Dapper;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Helpers;
using EnlaceComercialPro.Services;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace EnlaceComercialPro.Controllers
{
    /// <summary>
    /// Every action requires an authenticated user in the Admin or Operaciones role; the two POST
    /// actions also pass through the RpaPolicy rate limiter.
    /// </summary>
    [Authorize(Roles = "Admin,Operaciones")]
    [ApiController]
    public class RpaController : Controller
    {
        private readonly ILogger<RpaController> _logger;
        private readonly ICompanyContext _companyContext;
        /// <summary>
        /// Evaluated on each access, so a query uses whatever connection string ICompanyContext
        /// holds at that moment rather than one captured in the constructor.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString;

        /// <summary>
        /// Single-element option arrays handed to SelectOptionAsync, which matches them against
        /// each dropdown option's value or label; being static, they are shared by all requests.
        /// </summary>
        private static readonly string[] _op04 = new string[] { "04" };
        private static readonly string[] _op626 = new string[] { "626" };
        private static readonly string[] _opG01 = new string[] { "G01" };

        public RpaController(ILogger<RpaController> logger, IConfiguration configuration, ICompanyContext companyContext)
        {
            _companyContext = companyContext;
            _logger = logger;
        }

        /// <summary>
        /// Renders the descarga-sat view after setting MenuActivo and SubMenu for the view to read.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/descarga-sat")]
        public IActionResult VistaDescargaSat()
        {
            ViewData["MenuActivo"] = "Fiscal";
            ViewBag.SubMenu = "DescargaSat";
            return View("descarga-sat");
        }

        /// <summary>
        /// On success the response is a PNG screenshot. If any step that is not individually
        /// guarded throws, the caller gets 400 with the exception message, and the using
        /// declarations dispose the browser on either exit.
        /// </summary>
        [EnableRateLimiting("RpaPolicy")]
        [HttpPost("/api/EnlaceComercialPro/rpa-walmart")]
        public async Task<IActionResult> RpaWalmart([FromBody] DatosTicket req)
        {
            try
            {
                using var playwright = await Playwright.CreateAsync();
                // With Headless false a browser window opens on the host running the server, and
                // SlowMo inserts a 500 ms pause before each Playwright operation.
                await using var browser = await playwright.Chromium.LaunchAsync(new BrowserTypeLaunchOptions
                {
                    Headless = false, 
                    SlowMo = 500       
                });

                var context = await browser.NewContextAsync();
                var page = await context.NewPageAsync();

                await page.GotoAsync("https://facturacion.walmartmexico.com.mx/");
                // Each optional click sits in its own empty catch so that a missing popup or link
                // does not stop the flow.
                try { await page.GetByRole(AriaRole.Button, new() { Name = "Close" }).ClickAsync(); } catch { }
                try
                {
                    // Nth(5) is zero-based, so this clicks the sixth div whose text contains
                    // Obtener factura; the link with that name is the fallback.
                    await page.Locator("div").Filter(new() { HasText = "Obtener factura" }).Nth(5).ClickAsync();
                }
                catch
                {
                    try { await page.GetByRole(AriaRole.Link, new() { Name = "Obtener factura" }).ClickAsync(); } catch { }
                }
                // RFC and postal code are fixed literals; only the ticket and transaction come
                // from the request, and null becomes an empty string.
                string rfcLimpio = "EMP010101AB1".Trim();  
                string cpLimpio = "01000".Trim();        
                string ticketLimpio = (req.NumeroTicket ?? "").Trim();
                string transaccionLimpia = (req.Transaccion ?? "").Trim();

                // Lets pending requests settle so the form rendered by the earlier clicks is
                // present before the lookups below.
                await page.WaitForLoadStateAsync(LoadState.NetworkIdle);

                try
                {
                    await page.GetByRole(AriaRole.Button, new() { Name = "Consulta o reenvía tu factura" }).ClickAsync();
                    var campoTicket = page.GetByRole(AriaRole.Textbox, new() { Name = "Número de Ticket o factura" });
                    // If the ticket box is not visible within 5000 ms the wait throws, and control
                    // drops to the catch below without submitting anything.
                    await campoTicket.WaitForAsync(new() { State = WaitForSelectorState.Visible, Timeout = 5000 });
                    await campoTicket.FillAsync(ticketLimpio); 
                    await page.GetByRole(AriaRole.Button, new() { Name = "Continuar" }).ClickAsync();              
                    campoTicket = null;
                }
                catch (Exception) { /* Si no está el botón de modo consulta, asumimos que ya estamos en el formulario */ }

                // Whether the PDF radio becomes visible within 4000 ms picks the branch: visible
                // leads to the download path, a timeout leads to the form-filling path.
                ILocator btnPdfConsulta = page.GetByRole(AriaRole.Radio, new() { Name = "PDF" });
                bool existeError = false;
                try
                {
                    await btnPdfConsulta.WaitForAsync(new() { State = WaitForSelectorState.Visible, Timeout = 4000 });
                    existeError = true;
                }
                catch { existeError = false; }

                if (existeError)
                {
                    await btnPdfConsulta.CheckAsync();
                    // The fixed 5 s pause gives the result details time to render before the body
                    // text is scraped.
                    await Task.Delay(5000);
                    var textoPagina = await page.InnerTextAsync("body");
                    string folio = Regex.Match(textoPagina, @"ICACR\d+").Value;
                    // Folio takes the first ICACR-plus-digits run. Total takes the first dollar
                    // amount with the symbol and thousands separators removed, so $1,234.50
                    // becomes 1234.50. The defaults below keep the file name complete when either
                    // match is empty.
                    string total = Regex.Match(textoPagina, @"\$(\d{1,3}(,\d{3})*(\.\d{2})?)").Value.Replace("$", "").Replace(",", "");
                    if (string.IsNullOrEmpty(folio)) folio = "SIN_FOLIO";
                    if (string.IsNullOrEmpty(total)) total = "0.00";
                    // The download listener is armed before the Aceptar click so that a download
                    // started by that click is captured; the last Aceptar button is tried first,
                    // then an input whose value is Aceptar.
                    var download = await page.RunAndWaitForDownloadAsync(async () =>
                    {
                        try { await page.GetByRole(AriaRole.Button, new() { Name = "Aceptar" }).Last.ClickAsync(); }
                        catch { await page.Locator("input[value='Aceptar']").ClickAsync(); }
                    });
                    string nombreFinal = $"Folio_{folio}_Total_{total}.pdf";
                    // For example, the file is saved as Folio_ICACR123_Total_1234.50.pdf under
                    // Downloads in the profile of the account running the process. The HTTP
                    // response carries only the screenshot, not the PDF.
                    string rutaFinal = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads", nombreFinal);

                    await download.SaveAsAsync(rutaFinal);
                    var fotoResultado = await page.ScreenshotAsync(new PageScreenshotOptions { FullPage = true });
                    return File(fotoResultado, "image/png");
                }
                else
                {
                    // Alert and close buttons are dismissed one attempt at a time, and each
                    // failure is ignored independently before switching to the Facturar option.
                    try { await page.Locator("#divMsgAlerta").GetByRole(AriaRole.Button, new() { Name = "Cerrar" }).ClickAsync(); } catch { }

                    try { await page.GetByRole(AriaRole.Button, new() { Name = "Cerrar" }).ClickAsync(); } catch { }

                    try { await page.GetByRole(AriaRole.Button, new() { Name = "Close" }).ClickAsync(); } catch { }

                    try
                    {
                        await page.GetByText("Facturar", new() { Exact = true }).First.ClickAsync();
                    }
                    catch { }
                    var campoRFC = page.GetByRole(AriaRole.Textbox, new() { Name = "Membresía o RFC" });
                    // Unlike the earlier steps this wait is not guarded. If the RFC box does not
                    // appear within 10000 ms, the exception reaches the outer catch and the caller
                    // gets 400.
                    await campoRFC.WaitForAsync(new() { State = WaitForSelectorState.Visible, Timeout = 10000 });

                    await campoRFC.FillAsync(rfcLimpio);                

                    await page.GetByRole(AriaRole.Textbox, new() { Name = "Código postal" }).FillAsync(cpLimpio);               
                    await page.GetByRole(AriaRole.Textbox, new() { Name = "Número de ticket" }).FillAsync(ticketLimpio);
                    await page.GetByRole(AriaRole.Textbox, new() { Name = "# Transacción" }).FillAsync(transaccionLimpia);

                    await page.GetByRole(AriaRole.Button, new() { Name = "Continuar" }).ClickAsync();
                    await page.WaitForLoadStateAsync(LoadState.NetworkIdle);
                    // IsVisibleAsync checks immediately and does not wait, so this 2 s pause gives
                    // the next step's dropdowns a chance to appear before their visibility is
                    // tested.
                    await Task.Delay(2000);
                    var dropPago = page.Locator("#ctl00_ContentPlaceHolder1_ddlPaymentType");
                    // The payment-type step runs only when its dropdown is visible; it selects
                    // _op04 and continues.
                    if (await dropPago.IsVisibleAsync())
                    {
                        await dropPago.SelectOptionAsync(_op04);
                        await Task.Delay(2000);
                        await page.GetByRole(AriaRole.Button, new() { Name = "Continuar" }).ClickAsync();
                    }
                    var dropRegimen = page.Locator("#ctl00_ContentPlaceHolder1_ddlregimenFiscal");
                    // The fiscal-data step fills the first input whose id contains razon or nombre
                    // (the i flag makes the match case-insensitive). It then sets regime and CFDI
                    // use with 1 s pauses, confirms with Aceptar, and treats the final Continuar
                    // as optional.
                    if (await dropRegimen.IsVisibleAsync())
                    {
                        try
                        {
                            await page.Locator("input[id*='razon' i], input[id*='nombre' i]").First.FillAsync("EMPRESA DEMO SA");
                        }
                        catch { }
                        await dropRegimen.SelectOptionAsync(_op626);
                        await Task.Delay(1000);
                        await page.Locator("#ctl00_ContentPlaceHolder1_ddlusoCFDI").SelectOptionAsync(_opG01);
                        await Task.Delay(1000);
                        await page.GetByRole(AriaRole.Button, new() { Name = "Aceptar" }).ClickAsync();
                        try
                        {
                            await page.GetByRole(AriaRole.Button, new() { Name = "Continuar" }).ClickAsync();
                        }
                        catch { }
                    }
                    // Waits 5 s so the screenshot reflects the page after the last submission.
                    await Task.Delay(5000);
                    var fotoResultado = await page.ScreenshotAsync(new PageScreenshotOptions { FullPage = true });
                    return File(fotoResultado, "image/png");
                }
            }
            catch (Exception ex)
            {
                return BadRequest(new { error = ex.Message });
            }
        }

        /// <summary>
        /// Loads the portal and records one log entry per stage, each with a screenshot path. It
        /// returns 200 with a message, resultados set to 0 and the collected logs.
        /// </summary>
        [EnableRateLimiting("RpaPolicy")]
        [HttpPost("/api/EnlaceComercialPro/descarga-sat-rpa")]
        public async Task<IActionResult> RpaDescargaSat([FromForm] DescargaSatReq req)
        {
            // Declared outside the try so the 400 response still includes the steps logged before
            // the failure.
            var logs = new List<object>();
            try
            {
                using var playwright = await Playwright.CreateAsync();
                await using var browser = await playwright.Chromium.LaunchAsync(new BrowserTypeLaunchOptions
                {
                    Headless = false,
                    SlowMo = 1000
                });

                var context = await browser.NewContextAsync();
                var page = await context.NewPageAsync();
                // A null RFC becomes DESCONOCIDO, and that text then appears in every screenshot
                // file name for this run.
                string rfcId = req.Rfc?.Trim() ?? "DESCONOCIDO";

                await page.GotoAsync("https://portalcfdi.facturaelectronica.sat.gob.mx/");
                logs.Add(new { paso = "Navegación", resultado = "Portal del SAT cargado.", captura = await TomarCapturaRobot(page, rfcId, "inicio") });


                // Only the exact string FIEL selects the first message; any other AuthMode,
                // including null, takes the CIEC message.
                if (req.AuthMode == "FIEL")
                {
                    logs.Add(new { paso = "Autenticación FIEL", resultado = "Cargando archivos .cer y .key...", captura = await TomarCapturaRobot(page, rfcId, "fiel_loading") });
                }
                else
                {
                    logs.Add(new { paso = "Autenticación CIEC", resultado = "Ingresando RFC y Contraseña...", captura = await TomarCapturaRobot(page, rfcId, "ciec_typing") });
                }
                // The waits between captures are fixed delays; they do not check the page for any
                // condition.
                await Task.Delay(3000);
                logs.Add(new { paso = "Validación", resultado = "Esperando respuesta del servidor del SAT...", captura = await TomarCapturaRobot(page, rfcId, "espera_login") });
                await Task.Delay(2000);
                logs.Add(new { paso = "Consulta", resultado = $"Consultando documentos del periodo {req.Anio}/{req.Mes}", captura = await TomarCapturaRobot(page, rfcId, "consulta") });
                return Ok(new { mensaje = "Proceso ejecutado (Prueba de concepto)", resultados = 0, logs = logs });
            }
            catch (Exception ex)
            {
                return BadRequest(new { error = ex.Message, logs = logs });
            }
        }

        /// <summary>
        /// Returns the web path of a viewport-only screenshot, or an empty string on any failure,
        /// so a failed capture never ends the calling flow.
        /// </summary>
        private async Task<string> TomarCapturaRobot(IPage page, string rfc, string paso)
        {
            try
            {
                // Splitting on the invalid file-name characters and concatenating removes them;
                // then every double dot is dropped, so AB/C..D becomes ABCD.
                string rfcSeguro = string.Concat((rfc ?? "").Split(System.IO.Path.GetInvalidFileNameChars())).Replace("..", "");
                // The timestamp resolves only to the second, so two captures with the same RFC and
                // step in the same second get the same name.
                string filename = $"Robot_{rfcSeguro}_{paso}_{DateTime.Now:yyyyMMdd_HHmmss}.png";
                // The folder is resolved from the process's current directory, not the content
                // root, and is created on first use.
                string rutaCarpeta = System.IO.Path.Combine(Directory.GetCurrentDirectory(), "wwwroot", "img", "robot");
                if (!System.IO.Directory.Exists(rutaCarpeta))
                    System.IO.Directory.CreateDirectory(rutaCarpeta);
                string rutaCompleta = System.IO.Path.Combine(rutaCarpeta, filename);
                await page.ScreenshotAsync(new PageScreenshotOptions { Path = rutaCompleta, FullPage = false });
                // The returned path mirrors the folder under wwwroot, with forward slashes
                // regardless of host OS.
                return "/img/robot/" + filename; 
            }
            catch { return ""; }
        }
        /// <summary>
        /// Writes one header row plus one row per Concepto for a CFDI XML, unless its UUID is
        /// already stored. Every exception is written to the console and not rethrown, so callers
        /// cannot tell whether anything was saved.
        /// </summary>
        private async Task GuardarComprobanteSat(string xml, string tipoOperacion, int idEmpresa)
        {
            try
            {
                var doc = System.Xml.Linq.XDocument.Parse(xml);
                // Child elements are looked up in the root element's own namespace, so the XML's
                // declared namespace decides the names matched.
                var ns = doc.Root?.Name.Namespace ?? "http://www.sat.gob.mx/cfd/4";
                var comp = doc.Root;
                if (comp == null) return;

                var emisor = comp.Element(ns + "Emisor");
                var receptor = comp.Element(ns + "Receptor");
                var conceptos = comp.Element(ns + "Conceptos")?.Elements(ns + "Concepto");
                var complemento = comp.Element(ns + "Complemento");
                // The stamp element lives in its own namespace under Complemento. Its UUID is the
                // duplicate key, and a fresh random GUID is used when there is no stamp, so such
                // XML never matches an existing row.
                var timbre = complemento?.Element((System.Xml.Linq.XNamespace)"http://www.sat.gob.mx/TimbreFiscalDigital" + "TimbreFiscalDigital");
                string uuid = timbre?.Attribute("UUID")?.Value ?? Guid.NewGuid().ToString();

                using var db = new SqlConnection(_connectionString);

                // Any existing row with this UUID ends the method before anything is written.
                var existe = await db.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM SAT_ComprobantesXML WHERE Uuid = @uuid", new { uuid });
                if (existe > 0) return; // Ya existe, no insertar

                // SCOPE_IDENTITY in the same batch returns the identity of the header just
                // inserted, which every concept row then references.
                string sqlCab = @"
                    INSERT INTO SAT_ComprobantesXML (Uuid, TipoComprobante, TipoOperacion, RfcEmisor, NombreEmisor, RfcReceptor, NombreReceptor, FechaEmision, SubTotal, Total, Moneda, XmlContenido, IdEmpresa)
                    VALUES (@uuid, @tipoComp, @tipoOp, @rfcE, @nomE, @rfcR, @nomR, @fecha, @sub, @total, @moneda, @xml, @idEmp);
                    SELECT CAST(SCOPE_IDENTITY() as int);";

                // Fecha, SubTotal and Total are parsed with the current culture. Missing SubTotal
                // or Total become 0 and a missing Fecha becomes the current time, while a
                // malformed value throws before the insert.
                int idCabecera = await db.QuerySingleAsync<int>(sqlCab, new
                {
                    uuid,
                    tipoComp = comp.Attribute("TipoDeComprobante")?.Value,
                    tipoOp = tipoOperacion,
                    rfcE = emisor?.Attribute("Rfc")?.Value,
                    nomE = emisor?.Attribute("Nombre")?.Value,
                    rfcR = receptor?.Attribute("Rfc")?.Value,
                    nomR = receptor?.Attribute("Nombre")?.Value,
                    fecha = DateTime.Parse(comp.Attribute("Fecha")?.Value ?? DateTime.Now.ToString()),
                    sub = decimal.Parse(comp.Attribute("SubTotal")?.Value ?? "0"),
                    total = decimal.Parse(comp.Attribute("Total")?.Value ?? "0"),
                    moneda = comp.Attribute("Moneda")?.Value,
                    xml = xml,
                    idEmp = idEmpresa
                });

                if (conceptos != null)
                {
                    // Each concept is inserted separately with no transaction. If a later concept
                    // fails to parse, the header and the earlier concepts stay in the database.
                    foreach (var con in conceptos)
                    {
                        string sqlDet = @"
                            INSERT INTO SAT_ComprobantesConceptos (IdComprobante, ClaveProdServ, NoIdentificacion, Cantidad, ClaveUnidad, Descripcion, ValorUnitario, Importe, SubtotalPartida)
                            VALUES (@idCab, @clv, @noId, @cant, @uni, @desc, @valU, @imp, @sub);";

                        // SubtotalPartida is filled from the same Importe attribute as Importe,
                        // and missing numeric attributes become 0.
                        await db.ExecuteAsync(sqlDet, new
                        {
                            idCab = idCabecera,
                            clv = con.Attribute("ClaveProdServ")?.Value,
                            noId = con.Attribute("NoIdentificacion")?.Value,
                            cant = decimal.Parse(con.Attribute("Cantidad")?.Value ?? "0"),
                            uni = con.Attribute("ClaveUnidad")?.Value,
                            desc = con.Attribute("Descripcion")?.Value,
                            valU = decimal.Parse(con.Attribute("ValorUnitario")?.Value ?? "0"),
                            imp = decimal.Parse(con.Attribute("Importe")?.Value ?? "0"),
                            sub = decimal.Parse(con.Attribute("Importe")?.Value ?? "0") 
                        });
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors go to the console rather than the injected logger.
                Console.WriteLine("Error parseando XML: " + ex.Message);
            }
        }
    }
}
