/*
 * Serves the pages and JSON endpoints of the ADD accounting module for the active company. Query
 * actions check a client-supplied database name against the company's RFC before calling
 * AddQueryService. Reporting actions instead resolve the company's own metadata database from that
 * RFC. Upload, export and auto-sync actions relay requests to the bridge service through
 * BridgeHttpClientFactory. Every AddQueryService call runs on a connection string derived from the
 * active company's, with the database name replaced by DatabaseConfig.GestionNomina. Query
 * endpoints answer failures with 500, while reporting and bridge endpoints answer 200 with an
 * error field, so callers get a zero or empty payload instead of an error status.
 */
#nullable disable
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Contabilidad.Datos;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Net.Http.Json;
using System.Text;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers
{
    /// <summary>
    /// These class-level attributes apply to every action. Each action adds its own narrower
    /// RequiresPermission and ModuloActivo on top of them.
    /// </summary>
    [Authorize(Policy = "Interno")]
    [RequiresPermission("ADD.*")]
    [ApiController]
    [Route("api/[controller]")]
    [RequiresModule("MOD_ADD", "MOD_COMERCIAL")]
    public class ADDController : Controller
    {
        /// <summary>
        /// Same server as the active company's connection, but with the database name set to
        /// DatabaseConfig.GestionNomina. Every AddQueryService call receives it. Unlike
        /// _comercialConnectionString, it is computed once in the constructor.
        /// </summary>
        private readonly string _addConnectionString;
        private readonly ICompanyContext _companyContext;
        /// <summary>Connection string de la empresa activa vía ICompanyContext. Se resuelve por request (sin cache por-instancia) para respetar el switcher.</summary>
        private string _comercialConnectionString => _companyContext.ConnectionString;
        private readonly IConfiguration _config;
        private readonly BridgeHttpClientFactory _bridgeFactory;
        private readonly ILogger<ADDController> _logger;

        public ADDController(IConfiguration configuration, ICompanyContext companyContext, BridgeHttpClientFactory bridgeFactory, ILogger<ADDController> logger)
        {
            _companyContext = companyContext;
            _logger = logger;
            _config = configuration;
            _bridgeFactory = bridgeFactory;
            // The company context is read during construction, so the active company must already
            // be resolved when the controller is created.
            _addConnectionString = DatabaseConfig.SetDatabaseName(_comercialConnectionString, DatabaseConfig.GestionNomina);
        }
        // ── HTML SHELLS ─────────────────────────────────────────────
        [RequiresPermission("ADD.Explorador")]
        [ModuloActivo("MOD_ADD_EXPLORADOR", "MOD_ADD")]
        [HttpGet("DashboardADD")]
        public IActionResult DashboardADD()
        {
            // Puts the page's token under the shared context key so the view can pick it up.
            ViewData[ADD01Constants.TokenContextKey] = ADD01Constants.TokenGestionXml;
            return View("DashboardADD");
        }
        [RequiresPermission("ADD.Reporteador")]
        [ModuloActivo("MOD_ADD_REPORTEADOR", "MOD_ADD")]
        [HttpGet("ReporteadorADD")]
        public IActionResult ReporteadorADD([FromQuery] string anio, [FromQuery] string mes)
        {
            ViewData[ADD01Constants.TokenContextKey] = ADD01Constants.TokenReporteadorAdd;
            // Both values must parse, the year must be 2000–2100 and the month 1–12. For example,
            // anio=2024 with mes=13 sets neither, so the view gets no launch period at all.
            if (int.TryParse(anio, out var y) && int.TryParse(mes, out var m)
                && y >= 2000 && y <= 2100 && m >= 1 && m <= 12)
            {
                ViewBag.LaunchAnio = y;
                ViewBag.LaunchMes = m;
            }

            return View("ReporteadorADD");
        }

        // ── RFC de la empresa activa ────────────────────────
        [HttpGet("empresa-activa")]
        public async Task<IActionResult> EmpresaActiva()
        {
            // Returns whatever RfcEmpresaActivaAsync produced, which may be an empty string but is
            // never null.
            var rfc = await RfcEmpresaActivaAsync();
            return Ok(new { rfc });
        }

        /// <summary>
        /// Resolves the active company's RFC in two steps and swallows every exception, so callers
        /// always get a string, possibly empty. Unlike MiRfcAsync, it neither trims nor
        /// upper-cases, and it falls back to configuration.
        /// </summary>
        private async Task<string> RfcEmpresaActivaAsync()
        {
            var rfc = "";
            try
            {
                // The value returned by ObtenerNombreBaseDatosAsync(4) on the active company's
                // connection string is taken as the RFC. A null result becomes an empty string.
                rfc = (await _comercialConnectionString.ObtenerNombreBaseDatosAsync(4)) ?? "";
            }
            catch { }

            if (string.IsNullOrEmpty(rfc))
            {
                try
                {
                    // Fallback: DefaultConnection from configuration is split on both ';' and '=',
                    // so every key and every value becomes its own piece, and the last piece 12 or
                    // 13 characters long is taken. For example, "Server=db;Database=ABCDEFGHIJKL"
                    // yields ABCDEFGHIJKL. With no such piece, the result stays empty.
                    var cs = _config.GetValue<string>("ConnectionStrings:DefaultConnection") ?? "";
                    if (!string.IsNullOrEmpty(cs))
                        rfc = cs.Split(new[] { ';', '=' }).LastOrDefault(s => s.Length >= 12 && s.Length <= 13) ?? "";
                }
                catch { }
            }
            return rfc;
        }

        // ── Lista de empresas (BBDD Gestion_Nomina disponibles) ──
        [RequiresPermission("ADD.Explorador")]
        [ModuloActivo("MOD_ADD_EXPLORADOR", "MOD_ADD")]
        [HttpGet("empresas")]
        public async Task<IActionResult> ListarEmpresas()
        {
            try
            {
                // Without an RFC the list is empty rather than an error, so such a company simply
                // sees no databases.
                var miRfc = await MiRfcAsync();
                if (string.IsNullOrEmpty(miRfc)) return Ok(Array.Empty<object>());
                var empresas = await AddQueryService.ListarBBDDsDisponiblesAsync(_addConnectionString, miRfc);
                return Ok(empresas);
            }
            catch (Exception ex)
            {
                ControllerExceptionLogger.LogServerError(HttpContext, ex, "con=ADDController", "act=ListarEmpresas");
                return StatusCode(500, new { error = "Error interno al obtener datos." });
            }
        }

        /// <summary>
        /// Stricter RFC lookup used by every ownership check and by the KPI query. It has no
        /// configuration fallback, and it trims and upper-cases the result so all comparisons see
        /// one form. Any exception yields an empty string, which every caller treats as not
        /// authorized or as no data.
        /// </summary>
        private async Task<string> MiRfcAsync()
        {
            try
            {
                var nombre = (await _comercialConnectionString.ObtenerNombreBaseDatosAsync(4)) ?? "";
                return nombre.Trim().ToUpperInvariant();
            }
            catch { return ""; }
        }

        // ── QUERY ACTIONS ───────────────────────────────────────────
        /// <summary>
        /// La BD debe tener un nombre válido y pertenecer a la cartera del RFC
        /// de la empresa activa. Si falla cualquiera de las dos → DB rechazada.
        /// </summary>
        private async Task<bool> IsValidDbMetaAsync(string dbMeta)
        {
            // The name syntax is checked first, so a malformed name is rejected without touching
            // the database. Only then is the RFC resolved and membership confirmed through
            // AddQueryService.
            if (string.IsNullOrWhiteSpace(dbMeta) || !DatabaseConfig.IsValidDatabaseName(dbMeta)) return false;
            var miRfc = await MiRfcAsync();
            if (string.IsNullOrEmpty(miRfc)) return false;
            return await AddQueryService.IsValidDbNameAsync(_addConnectionString, dbMeta, miRfc);
        }

        /// <summary>
        /// Same two-step check as IsValidDbMetaAsync, but for the XML content database, confirmed
        /// through IsValidContenidoDbAsync instead of IsValidDbNameAsync.
        /// </summary>
        private async Task<bool> IsValidDbContentAsync(string dbContent)
        {
            if (string.IsNullOrWhiteSpace(dbContent)) return false;
            if (!DatabaseConfig.IsValidDatabaseName(dbContent)) return false;
            var miRfc = await MiRfcAsync();
            if (string.IsNullOrEmpty(miRfc)) return false;
            return await AddQueryService.IsValidContenidoDbAsync(_addConnectionString, dbContent, miRfc);
        }

        [RequiresPermission("ADD.Explorador")]
        [ModuloActivo("MOD_ADD_EXPLORADOR", "MOD_ADD")]
        [HttpGet("comprobantes")]
        public async Task<IActionResult> BuscarComprobantes(
            [FromQuery] string dbMeta, [FromQuery] string? tipo,
            [FromQuery] string? rfcEmisor, [FromQuery] string? rfcReceptor,
            [FromQuery] string? folio,
            [FromQuery] string? uuid, [FromQuery] string? direccion = null,
            [FromQuery] DateTime? fechaDesde = null, [FromQuery] DateTime? fechaHasta = null,
            [FromQuery] int pagina = 1, [FromQuery] int porPagina = 50,
            [FromQuery] bool soloEfos = false)
        {
            // Validation runs outside the try block and before paging, so a rejected database
            // answers 400 and never reaches the query.
            if (!await IsValidDbMetaAsync(dbMeta))
                return BadRequest(new { error = "Base de datos no válida." });

            // Paging values are clamped rather than rejected: pagina 0 becomes 1, porPagina 0
            // becomes 1 and porPagina 600 becomes 500.
            if (pagina < 1) pagina = 1;
            if (porPagina < 1) porPagina = 1;
            if (porPagina > 500) porPagina = 500; // Cap superior

            try
            {
                var filtro = new AddFiltroComprobantes(tipo, rfcEmisor, rfcReceptor, folio, uuid, direccion, fechaDesde, fechaHasta, soloEfos);
                var (total, result) = await AddQueryService.BuscarComprobantesAsync(_addConnectionString, dbMeta, filtro, pagina, porPagina);
                // totalPaginas rounds up: total 101 with porPagina 50 gives 3, and total 0 gives
                // 0. The echoed pagina and porPagina are the clamped values, not the raw query.
                return Ok(new { total, pagina, porPagina, totalPaginas = (int)Math.Ceiling((double)total / porPagina), data = result });
            }
            catch (Exception ex)
            {
                ControllerExceptionLogger.LogServerError(HttpContext, ex, "con=ADDController", "act=BuscarComprobantes");
                return StatusCode(500, new { error = "Error interno al obtener datos." });
            }
        }

        [RequiresPermission("ADD.Explorador")]
        [ModuloActivo("MOD_ADD_EXPLORADOR", "MOD_ADD")]
        [HttpGet("xml-content")]
        public async Task<IActionResult> ObtenerXmlContent([FromQuery] string dbContent, [FromQuery] string guidDocument)
        {
            if (!await IsValidDbContentAsync(dbContent))
                return BadRequest(new { error = "Base de contenido XML no válida." });

            // The GUID only has to parse. The original string, not the parsed value, is what gets
            // passed to the query.
            if (!Guid.TryParse(guidDocument, out _))
                return BadRequest(new { error = "GUID de documento no válido." });

            try
            {
                var bytes = await AddQueryService.GetXmlContentAsync(_addConnectionString, dbContent, guidDocument);
                // A null result becomes 404 with a plain-text message. Any bytes are sent back as
                // an XML download named comprobante.xml.
                if (bytes is null)
                    return NotFound("Archivo XML no encontrado o fue eliminado.");

                return File(bytes, "application/xml", "comprobante.xml");
            }
            catch (Exception ex)
            {
                ControllerExceptionLogger.LogServerError(HttpContext, ex, "con=ADDController", "act=ObtenerXmlContent");
                return StatusCode(500, new { error = "Error interno al obtener datos." });
            }
        }

        [RequiresPermission("ADD.Explorador")]
        [ModuloActivo("MOD_ADD_EXPLORADOR", "MOD_ADD")]
        [HttpGet("conceptos")]
        public async Task<IActionResult> ObtenerConceptos([FromQuery] string dbMeta, [FromQuery] string guidDocument)
        {
            if (!await IsValidDbMetaAsync(dbMeta))
                return BadRequest(new { error = "Base de datos no válida." });

            try
            {
                // Returns whatever GetConceptosAsync yields for the document in the validated
                // metadata database.
                var result = await AddQueryService.GetConceptosAsync(_addConnectionString, dbMeta, guidDocument);
                return Ok(result);
            }
            catch (Exception ex)
            {
                ControllerExceptionLogger.LogServerError(HttpContext, ex, "con=ADDController", "act=ObtenerConceptos");
                return StatusCode(500, new { error = "Error interno al obtener datos." });
            }
        }

        [RequiresPermission("ADD.Explorador")]
        [ModuloActivo("MOD_ADD_EXPLORADOR", "MOD_ADD")]
        [HttpGet("impuestos")]
        public async Task<IActionResult> ObtenerImpuestos([FromQuery] string dbMeta, [FromQuery] string guidDocument)
        {
            if (!await IsValidDbMetaAsync(dbMeta))
                return BadRequest(new { error = "Base de datos no válida." });

            try
            {
                // The tuple is unpacked and re-wrapped so the JSON carries separate traslados and
                // retenciones properties.
                var (traslados, retenciones) = await AddQueryService.GetImpuestosAsync(_addConnectionString, dbMeta, guidDocument);
                return Ok(new { traslados, retenciones });
            }
            catch (Exception ex)
            {
                ControllerExceptionLogger.LogServerError(HttpContext, ex, "con=ADDController", "act=ObtenerImpuestos");
                return StatusCode(500, new { error = "Error interno al obtener datos." });
            }
        }

        [RequiresPermission("ADD.Explorador")]
        [ModuloActivo("MOD_ADD_EXPLORADOR", "MOD_ADD")]
        [HttpGet("estadisticas")]
        public async Task<IActionResult> ObtenerEstadisticas([FromQuery] string dbMeta)
        {
            if (!await IsValidDbMetaAsync(dbMeta))
                return BadRequest(new { error = "Base de datos no válida." });

            try
            {
                // The three result sets come back together in one object with properties resumen,
                // asociaciones and porMes.
                var (resumen, asociaciones, porMes) = await AddQueryService.GetEstadisticasAsync(_addConnectionString, dbMeta);
                return Ok(new { resumen, asociaciones, porMes });
            }
            catch (Exception ex)
            {
                ControllerExceptionLogger.LogServerError(HttpContext, ex, "con=ADDController", "act=ObtenerEstadisticas");
                return StatusCode(500, new { error = "Error interno al obtener datos." });
            }
        }

        // ── REPORTEADOR ADD ─────────────────────────────────────────
        [RequiresPermission("ADD.Reporteador")]
        [ModuloActivo("MOD_ADD_REPORTEADOR", "MOD_ADD")]
        [HttpGet("kpis-compras")]
        public async Task<IActionResult> KpisCompras([FromQuery] int? mes, [FromQuery] int? anio)
        {
            try
            {
                // A missing month or year falls back to the current UTC month or year. Supplied
                // values are passed on without range checks.
                var m = mes ?? DateTime.UtcNow.Month;
                var y = anio ?? DateTime.UtcNow.Year;

                // Here the client does not choose the database; it is resolved from the active
                // company's RFC. A missing RFC or database yields zeros with dbFound false instead
                // of an error.
                var miRfc = await MiRfcAsync();
                if (string.IsNullOrEmpty(miRfc))
                    return Ok(new { comprasMes = 0m, comprasAnio = 0m, totalFacturas = 0, proveedores = 0, dbFound = false });

                var dbMeta = await AddQueryService.ResolverDbMetaAsync(_addConnectionString, miRfc);
                if (string.IsNullOrEmpty(dbMeta))
                    return Ok(new { comprasMes = 0m, comprasAnio = 0m, totalFacturas = 0, proveedores = 0, dbFound = false });

                // The result is read dynamically. A null result or null members fall back to zero,
                // while a member that does not exist throws at run time and lands in the catch
                // below.
                dynamic kpis = await AddQueryService.ComprasKpisAsync(_addConnectionString, dbMeta, miRfc, m, y);
                decimal compras = kpis?.Compras ?? 0m;
                decimal iva = kpis?.Iva ?? 0m;
                int fact = kpis?.Facturas ?? 0;
                int prov = kpis?.Proveedores ?? 0;
                return Ok(new { comprasMes = compras, comprasAnio = iva, totalFacturas = fact, proveedores = prov,
                    dbFound = true });
            }
            catch (Exception)
            {
                // Failures still answer 200, with the same shape as the no-data case plus an error
                // message.
                return Ok(new { comprasMes = 0m, comprasAnio = 0m, totalFacturas = 0, proveedores = 0, dbFound = false,
                    error = "Error al obtener los KPIs de compras." });
            }
        }

        [RequiresPermission("ADD.Reporteador")]
        [ModuloActivo("MOD_ADD_REPORTEADOR", "MOD_ADD")]
        [HttpGet("detalle-compras-proveedor")]
        public async Task<IActionResult> DetalleComprasProveedor([FromQuery] int? mes, [FromQuery] int? anio)
        {
            try
            {
                var m = mes ?? DateTime.UtcNow.Month;
                var y = anio ?? DateTime.UtcNow.Year;

                // Unlike KpisCompras, this uses RfcEmpresaActivaAsync, so the configuration
                // fallback applies and the RFC is passed on without trimming or upper-casing.
                var rfc = await RfcEmpresaActivaAsync();
                if (string.IsNullOrEmpty(rfc))
                    return Ok(new { data = Array.Empty<object>() });

                var dbMeta = await AddQueryService.ResolverDbMetaAsync(_addConnectionString, rfc);
                if (string.IsNullOrEmpty(dbMeta))
                    return Ok(new { data = Array.Empty<object>() });

                var result = await AddQueryService.ComprasPorProveedorAsync(_addConnectionString, dbMeta, rfc, m, y);
                return Ok(new { data = result });
            }
            catch (Exception)
            {
                // As in KpisCompras, any failure answers 200 with an empty data list and an error
                // message.
                return Ok(new { data = Array.Empty<object>(), error = "Error al obtener el detalle de compras." });
            }
        }

        // ── Carga de XMLs (proxy al Bridge) ──────────
        /// <summary>
        /// Recibe uno o varios XMLs CFDI y los reenvía al Bridge
        /// (POST /api/xml-upload). Devuelve el resultado por archivo.
        /// </summary>
        [RequiresPermission("ADD.Explorador")]
        [ModuloActivo("MOD_ADD_EXPLORADOR", "MOD_ADD")]
        [HttpPost("cargar-xml")]
        [ValidateAntiForgeryToken]
        [RequestSizeLimit(50_000_000)]
        public async Task<IActionResult> CargarXml([FromForm] string rfc, [FromForm] List<IFormFile> archivos)
        {
            // Both input checks run before the RFC lookup, so a missing RFC or an empty file list
            // answers 400.
            if (string.IsNullOrWhiteSpace(rfc)) return BadRequest(new { error = "Falta el RFC." });
            if (archivos == null || archivos.Count == 0) return BadRequest(new { error = "No se recibió ningún archivo." });

            // IDOR: el RFC forzado por el cliente debe ser la empresa activa.
            var miRfc = await MiRfcAsync();
            // The client value is trimmed and upper-cased and the comparison is case-insensitive,
            // so " abc " matches ABC. An unresolvable company RFC also answers 403.
            if (string.IsNullOrEmpty(miRfc) ||
                !string.Equals(rfc.Trim().ToUpperInvariant(), miRfc, StringComparison.OrdinalIgnoreCase))
                return StatusCode(403, new { error = "RFC no autorizado para esta empresa." });

            // One result entry per uploaded file, in upload order. A failing file adds an entry
            // with ok false instead of aborting the batch.
            var resultados = new List<object>();
            // A single bridge client serves the whole batch and is disposed when the action
            // returns.
            using var http = _bridgeFactory.Create();

            foreach (var f in archivos)
            {
                // Each entry starts with the file name, so the caller can match even failed files.
                var item = new Dictionary<string, object?> { ["nombreArchivo"] = f.FileName };
                try
                {
                    string texto;
                    // The file is read fully into a string and re-sent as UTF-8 application/xml.
                    // StreamReader honors a byte-order mark and otherwise reads UTF-8.
                    using (var rd = new StreamReader(f.OpenReadStream()))
                        texto = await rd.ReadToEndAsync();

                    using var cont = new StringContent(texto, System.Text.Encoding.UTF8, "application/xml");
                    // The client's RFC is sent as submitted, escaped for the query string. It has
                    // already been matched against the company RFC above.
                    var url = "/api/xml-upload?rfc=" + Uri.EscapeDataString(rfc);
                    var r = await http.PostAsync(url, cont);
                    var body = await r.Content.ReadAsStringAsync();

                    // The bridge response body is parsed as JSON whatever the HTTP status, and the
                    // status code itself is not inspected. A non-JSON body throws and is reported
                    // through the catch as a generic per-file error.
                    using (var doc = System.Text.Json.JsonDocument.Parse(body))
                    {
                        var root = doc.RootElement;
                        // ok and nuevo are true only when the property is a JSON true, and error
                        // is copied only when it is a string. tipoComprobante and uuid use
                        // GetString, which throws for any kind other than string or null, sending
                        // the file to the catch.
                        item["ok"] = root.TryGetProperty("ok", out var o) && o.ValueKind == System.Text.Json.JsonValueKind.True;
                        item["nuevo"] = root.TryGetProperty("nuevo", out var n) && n.ValueKind == System.Text.Json.JsonValueKind.True;
                        item["tipoComprobante"] = root.TryGetProperty("tipoComprobante", out var tc) ? tc.GetString() : null;
                        item["uuid"] = root.TryGetProperty("uuid", out var u) ? u.GetString() : null;
                        item["error"] = root.TryGetProperty("error", out var er) && er.ValueKind == System.Text.Json.JsonValueKind.String ? er.GetString() : null;
                    }
                }
                catch (Exception exItem)
                {
                    // The exception is logged with the file name, while the client only receives a
                    // fixed message.
                    _logger.LogError(exItem, "CargarXml.Item.Error para {File}", f.FileName);
                    item["ok"] = false;
                    item["error"] = "Error al procesar el archivo.";
                }
                resultados.Add(item);
            }
            return Ok(new { resultados });
        }

        // ── Exportar emitidas en bloque → proxy al Bridge ZIP ──
        [RequiresPermission("ADD.Explorador")]
        [ModuloActivo("MOD_ADD_EXPLORADOR", "MOD_ADD")]
        [HttpPost("enviar-emitidas")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EnviarEmitidas([FromForm] string rfc, [FromForm] string? desde, [FromForm] string? hasta, [FromForm] int top = 200)
        {
            // top is clamped to 1–2000 before any other check, so 0 becomes 1 and 5000 becomes
            // 2000.
            if (top < 1) top = 1;
            if (top > 2000) top = 2000;
            if (string.IsNullOrWhiteSpace(rfc)) return BadRequest(new { error = "Falta el RFC." });
            // IDOR: el RFC forzado por el cliente debe ser la empresa activa.
            var miRfc = await MiRfcAsync();
            if (string.IsNullOrEmpty(miRfc) ||
                !string.Equals(rfc.Trim().ToUpperInvariant(), miRfc, StringComparison.OrdinalIgnoreCase))
                return StatusCode(403, new { error = "RFC no autorizado para esta empresa." });
            try
            {
                using var http = _bridgeFactory.Create();
                // Raises this client's timeout to five minutes. The setter throws if the client
                // has already sent a request, and the empty catch ignores that.
                try { http.Timeout = TimeSpan.FromMinutes(5); } catch { }
                // desde and hasta are escaped and appended only when present. Their format is not
                // checked here.
                var url = $"/api/sat/emitidas/exportar?rfc={Uri.EscapeDataString(rfc)}&top={top}";
                if (!string.IsNullOrWhiteSpace(desde)) url += "&desde=" + Uri.EscapeDataString(desde);
                if (!string.IsNullOrWhiteSpace(hasta)) url += "&hasta=" + Uri.EscapeDataString(hasta);
                var resp = await http.PostAsync(url, null);
                var body = await resp.Content.ReadAsStringAsync();
                // The bridge body is returned verbatim as JSON with status 200, whatever status
                // the bridge answered.
                return Content(body, "application/json");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "EnviarEmitidas falló");
                // Failures reaching the bridge also answer 200, with ok false and a generic error.
                return Ok(new { ok = false, error = "Error interno." });
            }
        }

        /// <summary>Lee toggle + últimas ejecuciones → proxy al Bridge.</summary>
        [RequiresPermission("ADD.Explorador")]
        [ModuloActivo("MOD_ADD_EXPLORADOR", "MOD_ADD")]
        [HttpGet("auto-emitidas-config")]
        public async Task<IActionResult> AutoEmitidasConfig()
        {
            try
            {
                // Plain relay: no RFC or company value is sent with the request, and the bridge
                // body is passed back unchanged.
                using var http = _bridgeFactory.Create();
                var resp = await http.GetAsync("/api/sat/emitidas-auto");
                var body = await resp.Content.ReadAsStringAsync();
                return Content(body, "application/json");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "AutoEmitidasConfig falló");
                return Ok(new { ok = false, error = "Error interno." });
            }
        }

        /// <summary>Toggle on/off + ventana horas → proxy al Bridge.</summary>
        [RequiresPermission("ADD.Explorador")]
        [ModuloActivo("MOD_ADD_EXPLORADOR", "MOD_ADD")]
        [HttpPost("auto-emitidas-set")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> AutoEmitidasSet([FromBody] JsonElement body)
        {
            try
            {
                using var http = _bridgeFactory.Create();
                // The request JSON is forwarded as-is via GetRawText, with no field checks.
                // Besides the module permission, this action also requires one of the listed
                // roles.
                var c = new StringContent(body.GetRawText(), Encoding.UTF8, "application/json");
                var resp = await http.PostAsync("/api/sat/emitidas-auto", c);
                var txt = await resp.Content.ReadAsStringAsync();
                // As with the other relays, the bridge text comes back with status 200 regardless
                // of the bridge's status code.
                return Content(txt, "application/json");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "AutoEmitidasSet falló");
                return Ok(new { ok = false, error = "Error interno." });
            }
        }

        /// <summary>Tick manual (dispara ciclo para empresas con pendiente).</summary>
        [RequiresPermission("ADD.Explorador")]
        [ModuloActivo("MOD_ADD_EXPLORADOR", "MOD_ADD")]
        [HttpPost("auto-emitidas-run")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> AutoEmitidasRun()
        {
            try
            {
                using var http = _bridgeFactory.Create();
                // No body or company is sent, so this controller does not choose which companies
                // the run covers.
                var resp = await http.PostAsync("/api/sat/emitidas-auto/run", null);
                var txt = await resp.Content.ReadAsStringAsync();
                return Content(txt, "application/json");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "AutoEmitidasRun falló");
                return Ok(new { ok = false, error = "Error interno." });
            }
        }
    }
}
