using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Dapper;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Controllers
{
    /// <summary>
    /// Lectura segura de la Aplicación de Documentos DMS.
    /// Solo SELECT — los procesos corporativos escriben, nosotros consultamos.
    /// </summary>
    [Authorize]
    [ApiController]
    [Route("api/[controller]")]
    [RequiresModule("MOD_ADD", "MOD_COMERCIAL")]
    public class ADDController : Controller
    {
        private readonly Microsoft.Extensions.Configuration.IConfiguration _config;
        private readonly string _addConnectionString;
        private readonly Services.ICompanyContext _companyContext;

        private string _comercialConnectionString => _companyContext.ConnectionString;
        private readonly Services.BridgeHttpClientFactory _bridgeFactory;
        private readonly ILogger<ADDController> _logger;

        public ADDController(Microsoft.Extensions.Configuration.IConfiguration configuration,
            Services.ICompanyContext companyContext, Services.BridgeHttpClientFactory bridgeFactory, ILogger<ADDController> logger)
        {
            _companyContext = companyContext;
            _config = configuration;
            _bridgeFactory = bridgeFactory;
            _logger = logger;
            // Derivar connection a la base ADD desde la config principal
            var csb = new SqlConnectionStringBuilder(_comercialConnectionString);
            csb.Remove("Initial Catalog"); // se agrega dinámicamente al hacer queries
            csb.Remove("Database");
            _addConnectionString = csb.ConnectionString;
        }

        // ============================================================
        // GET /DashboardADD — vista principal del ADD (info estática)
        // ============================================================
        [HttpGet("DashboardADD")]
        public IActionResult DashboardADD()
        {
            ViewData["MenuActivo"] = "ADD";
            return View("~/Views/ADD/Explorador.cshtml");
        }

        // GET /ReporteadorADD — reporteador ADD (misma conexión)
        [HttpGet("ReporteadorADD")]
        public IActionResult ReporteadorADD()
        {
            ViewData["MenuActivo"] = "ReporteadorADD";
            return View("~/Views/ADD/Reporteador.cshtml");
        }

        // ============================================================
        // GET /api/ADD/empresa-activa — Obtener RFC de empresa activa (como Desktop)
        // A prueba de fallos: Intenta fuentes directas y fallback a la ruta compacta de Lorlerel
        // ============================================================
        [HttpGet("empresa-activa")]
        public async Task<IActionResult> EmpresaActiva()
        {
            string rfc = "";
            try
            {
                // 1. Prioridad Estructural: orgBusinessEntityMainInfo SQL
                using var db = new SqlConnection(_comercialConnectionString);
                var rfcDirecto = await db.QueryFirstOrDefaultAsync<string>(
                    "SELECT TOP 1 OfficialNumber FROM orgBusinessEntityMainInfo WITH(NOLOCK) WHERE BusinessEntityID = 1");
                rfc = rfcDirecto ?? "";
            }
            catch (Exception) { }

            if (string.IsNullOrEmpty(rfc))
            {
                // 2. Fallback avanzado: Extraer de la ruta "Rutas:DocumentosLorlerel" de appsettings, CFDDocumentos...
                try
                {
                    var docRoot = _config.GetValue<string>("Rutas:DocumentosLorlerel") ?? "";
                    if (!string.IsNullOrEmpty(docRoot))
                    {
                        var segments = docRoot.Split(new[] { '\\', '/' }, StringSplitOptions.RemoveEmptyEntries);
                        // buscamos el último folder con longitud de RFC (12 o 13 caracteres)
                        rfc = segments.LastOrDefault(s => s.Length >= 12 && s.Length <= 13) ?? "";
                    }
                }
                catch (Exception) { }
            }

            return Ok(new { rfc });
        }

        // ============================================================
        // GET /api/ADD/empresas — Directorio de empresas
        // ============================================================
        [HttpGet("empresas")]
        public async Task<IActionResult> ListarEmpresas()
        {
            try
            {
                using var db = new SqlConnection(_addConnectionString);
                var empresas = await db.QueryAsync<dynamic>(@"
                    SELECT idDataBase, GuidCompany, NombreEmpresa, RFC, Alias,
                           DB_DocumentsMetadata, DB_DocumentsContent,
                           DB_OthersMetadata, DB_OthersContent
                    FROM [DB_Directory].[dbo].[DatabaseDirectory]
                    ORDER BY NombreEmpresa");
                return Ok(empresas);
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { error = "Error conectando al ADD: " + ex.Message });
            }
        }

        /// <summary>Valida que el nombre de BD metadata exista en el directorio ADD y tenga formato seguro.</summary>
        private async Task<bool> IsValidDbMetaAsync(string dbMeta)
        {
            if (string.IsNullOrWhiteSpace(dbMeta)) return false;
            if (!Regex.IsMatch(dbMeta, @"^[A-Za-z0-9_\-.]+$")) return false;

            using var dbAdd = new SqlConnection(_addConnectionString);
            var count = await dbAdd.ExecuteScalarAsync<int>(
                "SELECT COUNT(1) FROM [DB_Directory].[dbo].[DatabaseDirectory] WHERE DB_DocumentsMetadata = @dbMeta",
                new { dbMeta });
            return count > 0;
        }

        /// <summary>Valida que el nombre de BD de contenido exista en el directorio ADD y tenga formato seguro.</summary>
        private async Task<bool> IsValidDbContentAsync(string dbContent)
        {
            if (string.IsNullOrWhiteSpace(dbContent)) return false;
            if (!Regex.IsMatch(dbContent, @"^[A-Za-z0-9_\-.]+$")) return false;

            using var dbAdd = new SqlConnection(_addConnectionString);
            var count = await dbAdd.ExecuteScalarAsync<int>(
                "SELECT COUNT(1) FROM [DB_Directory].[dbo].[DatabaseDirectory] WHERE DB_DocumentsContent = @dbContent",
                new { dbContent });
            return count > 0;
        }

        // ============================================================
        // GET /api/ADD/comprobantes — Buscar CFDIs con filtros
        // ============================================================
        [HttpGet("comprobantes")]
        public async Task<IActionResult> BuscarComprobantes(
            [FromQuery] string dbMeta,
            [FromQuery] string? tipo,
            [FromQuery] string? rfcEmisor,
            [FromQuery] string? rfcReceptor,
            [FromQuery] string? folio,
            [FromQuery] string? uuid,
            [FromQuery] DateTime? fechaDesde,
            [FromQuery] DateTime? fechaHasta,
            [FromQuery] int pagina = 1,
            [FromQuery] int porPagina = 50)
        {
            if (!await IsValidDbMetaAsync(dbMeta))
                return BadRequest(new { error = "dbMeta no autorizada" });

            try
            {
                using var db = new SqlConnection(_addConnectionString);

                var where = "WHERE 1=1";
                var parameters = new DynamicParameters();

                if (!string.IsNullOrEmpty(tipo)) { where += " AND c.TipoComprobante = @tipo"; parameters.Add("tipo", tipo); }
                if (!string.IsNullOrEmpty(rfcEmisor)) { where += " AND c.RfcEmisor LIKE @rfcEmisor"; parameters.Add("rfcEmisor", $"%{rfcEmisor}%"); }
                if (!string.IsNullOrEmpty(rfcReceptor)) { where += " AND c.RfcReceptor LIKE @rfcReceptor"; parameters.Add("rfcReceptor", $"%{rfcReceptor}%"); }
                if (!string.IsNullOrEmpty(folio)) { where += " AND (c.Folio LIKE @folio OR c.Serie + c.Folio LIKE @folio)"; parameters.Add("folio", $"%{folio}%"); }
                if (!string.IsNullOrEmpty(uuid)) { where += " AND CAST(c.UUID AS VARCHAR(36)) LIKE @uuid"; parameters.Add("uuid", $"%{uuid}%"); }
                if (fechaDesde.HasValue) { where += " AND c.Fecha >= @fechaDesde"; parameters.Add("fechaDesde", fechaDesde.Value); }
                if (fechaHasta.HasValue) { where += " AND c.Fecha <= @fechaHasta"; parameters.Add("fechaHasta", fechaHasta.Value.AddDays(1)); }

                var offset = (pagina - 1) * porPagina;
                parameters.Add("offset", offset);
                parameters.Add("porPagina", porPagina);

                var countSql = $"SELECT COUNT(*) FROM [{dbMeta}].[dbo].[Comprobante] c {where}";
                var total = await db.QuerySingleAsync<int>(countSql, parameters);

                var sql = $@"
                    SELECT c.GuidDocument, c.UUID, c.Serie, c.Folio, c.Fecha, 
                           c.RfcEmisor, c.NombreEmisor, c.RfcReceptor, c.NombreReceptor,
                           c.Subtotal, c.Total, c.TipoComprobante, c.TipoDocumento,
                           c.MetodoPago, c.MetodoPagoDesc, c.Moneda, c.FormaPago, c.FormaPagoDesc,
                           c.CondicionesPago, c.TotImpTraslado, c.TotImpRetenidos,
                           c.FechaTimbrado, c.UsoCFDI, c.UsoCFDI_Desc,
                           d.Status, d.IsAsoContabilidad, d.IsAsoComercial, d.IsAsoBancos,
                           d.MetadataEstatusApp, d.NotesApp, d.CancelStatus
                    FROM [{dbMeta}].[dbo].[Comprobante] c
                    LEFT JOIN [{dbMeta}].[dbo].[Documento] d ON c.GuidDocument = d.GuidDocument
                    {where}
                    ORDER BY c.Fecha DESC
                    OFFSET @offset ROWS FETCH NEXT @porPagina ROWS ONLY";

                var datos = await db.QueryAsync<dynamic>(sql, parameters);
                return Ok(new { total, pagina, porPagina, paginas = (int)Math.Ceiling((double)total / porPagina), datos });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { error = "Error consultando ADD: " + ex.Message });
            }
        }

        // ============================================================
        // GET /api/ADD/conceptos — Conceptos de un CFDI específico
        // ============================================================
        [HttpGet("conceptos")]
        public async Task<IActionResult> ObtenerConceptos(
            [FromQuery] string dbMeta,
            [FromQuery] string guidDocument)
        {
            if (!await IsValidDbMetaAsync(dbMeta))
                return BadRequest(new { error = "dbMeta no autorizada" });

            try
            {
                using var db = new SqlConnection(_addConnectionString);
                var sql = $@"
                    SELECT IdConcepto, CveProdSer, CveProdSerDesc, NoIdentificacion,
                           Cantidad, ClaveUnidad, ClaveUnidadDesc, Unidad,
                           Descripcion, ValorUnitario, Importe, Descuento,
                           ObjetoImp, ObjetoImpDesc
                    FROM [{dbMeta}].[dbo].[Conceptos]
                    WHERE GuidDocument = @guid
                    ORDER BY IdConcepto";
                var conceptos = await db.QueryAsync<dynamic>(sql, new { guid = guidDocument });
                return Ok(conceptos);
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { error = "Error obteniendo conceptos: " + ex.Message });
            }
        }

        // ============================================================
        // GET /api/ADD/impuestos — Impuestos de un CFDI
        // ============================================================
        [HttpGet("impuestos")]
        public async Task<IActionResult> ObtenerImpuestos(
            [FromQuery] string dbMeta,
            [FromQuery] string guidDocument)
        {
            if (!await IsValidDbMetaAsync(dbMeta))
                return BadRequest(new { error = "dbMeta no autorizada" });

            try
            {
                using var db = new SqlConnection(_addConnectionString);
                var traslados = await db.QueryAsync<dynamic>($@"
                    SELECT * FROM [{dbMeta}].[dbo].[Impuesto_Traslado]
                    WHERE GuidDocument = @guid", new { guid = guidDocument });
                var retenciones = await db.QueryAsync<dynamic>($@"
                    SELECT * FROM [{dbMeta}].[dbo].[Impuesto_Retencion]
                    WHERE GuidDocument = @guid", new { guid = guidDocument });
                return Ok(new { traslados, retenciones });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { error = "Error obteniendo impuestos: " + ex.Message });
            }
        }

        // ============================================================
        // GET /api/ADD/estadisticas — Estadísticas rápidas de la DB
        // ============================================================
        [HttpGet("estadisticas")]
        public async Task<IActionResult> ObtenerEstadisticas([FromQuery] string dbMeta)
        {
            if (!await IsValidDbMetaAsync(dbMeta))
                return BadRequest(new { error = "dbMeta no autorizada" });

            try
            {
                using var db = new SqlConnection(_addConnectionString);
                var resumen = await db.QueryAsync<dynamic>($@"
                    SELECT TipoDocumento, TipoComprobante, COUNT(*) AS Cantidad,
                           SUM(ISNULL(Total, 0)) AS MontoTotal
                    FROM [{dbMeta}].[dbo].[Comprobante]
                    GROUP BY TipoDocumento, TipoComprobante
                    ORDER BY Cantidad DESC");
                var asociaciones = await db.QueryFirstOrDefaultAsync<dynamic>($@"
                    SELECT 
                        SUM(CASE WHEN IsAsoContabilidad = 1 THEN 1 ELSE 0 END) AS EnContabilidad,
                        SUM(CASE WHEN IsAsoComercial = 1 THEN 1 ELSE 0 END) AS EnComercial,
                        SUM(CASE WHEN IsAsoBancos = 1 THEN 1 ELSE 0 END) AS EnBancos,
                        SUM(CASE WHEN IsAsoContabilidad = 0 AND IsAsoComercial = 0 AND IsAsoBancos = 0 THEN 1 ELSE 0 END) AS SinAsociar,
                        COUNT(*) AS TotalDocs
                    FROM [{dbMeta}].[dbo].[Documento]");
                var mensual = await db.QueryAsync<dynamic>($@"
                    SELECT TOP 12 FechaAnio AS Anio, FechaMes AS Mes, 
                           COUNT(*) AS Cantidad, SUM(ISNULL(Total, 0)) AS Monto
                    FROM [{dbMeta}].[dbo].[Comprobante]
                    WHERE FechaAnio IS NOT NULL
                    GROUP BY FechaAnio, FechaMes
                    ORDER BY FechaAnio DESC, FechaMes DESC");
                return Ok(new { resumen, asociaciones, mensual });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { error = "Error obteniendo estadísticas: " + ex.Message });
            }
        }

        // ============================================================
        // GET /api/ADD/xml-content — Contenido XML de un documento
        // ============================================================
        [HttpGet("xml-content")]
        public async Task<IActionResult> ObtenerXmlContent(
            [FromQuery] string dbContent,
            [FromQuery] string guidDocument)
        {
            if (!await IsValidDbContentAsync(dbContent))
                return BadRequest(new { error = "dbContent no autorizada" });

            try
            {
                using var db = new SqlConnection(_addConnectionString);
                var content = await db.QueryFirstOrDefaultAsync<byte[]>($@"
                    SELECT Content FROM [{dbContent}].[dbo].[Document]
                    WHERE GuidDocument = @guid", new { guid = guidDocument });
                if (content == null)
                    return NotFound("XML no encontrado en el ADD.");
                return File(content, "application/xml", "cfdi.xml");
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { error = "Error obteniendo XML: " + ex.Message });
            }
        }

        // ============================================================
        // GET /api/ADD/kpis-compras — Mes actual de compras CFDIs recibidos
        // ============================================================
        [HttpGet("kpis-compras")]
        public async Task<IActionResult> KpisCompras([FromQuery] int? mes, [FromQuery] int? anio)
        {
            try
            {
                int m = mes ?? DateTime.Now.Month;
                int a = anio ?? DateTime.Now.Year;
                
                // 1. Obtener RFC de empresa activa directo de las tablas
                using var dbComercial = new SqlConnection(_comercialConnectionString);
                var rfc = await dbComercial.QueryFirstOrDefaultAsync<string>(
                    "SELECT TOP 1 TaxPayerIdNumber FROM orgBusinessEntity WITH(NOLOCK) WHERE IsOwned = 1");
                if (string.IsNullOrEmpty(rfc)) return Ok(new { comprasMes = 0m, comprasAnio = 0m, totalFacturas = 0, proveedores = 0, ok = false });

                // 2. Obtener base ADD
                using var dbAdd = new SqlConnection(_addConnectionString);
                var dbMeta = await dbAdd.QueryFirstOrDefaultAsync<string>(
                    "SELECT TOP 1 DB_DocumentsMetadata FROM [DB_Directory].[dbo].[DatabaseDirectory] WHERE RFC = @rfc", new { rfc });
                if (string.IsNullOrEmpty(dbMeta)) return Ok(new { comprasMes = 0m, comprasAnio = 0m, totalFacturas = 0, proveedores = 0, ok = false });

                var sql = $@"
                    SELECT 
                        ISNULL(SUM(CASE WHEN FechaMes = @mes AND FechaAnio = @anio THEN Total ELSE 0 END), 0) AS ComprasMes,
                        ISNULL(SUM(CASE WHEN FechaAnio = @anio THEN Total ELSE 0 END), 0) AS ComprasAnio,
                        COUNT(CASE WHEN FechaMes = @mes AND FechaAnio = @anio THEN 1 END) AS TotalFacturas,
                        COUNT(DISTINCT CASE WHEN FechaMes = @mes AND FechaAnio = @anio THEN RfcEmisor END) AS Proveedores
                    FROM [{dbMeta}].[dbo].[Comprobante]
                    WHERE RfcReceptor = @rfc AND TipoComprobante = 'I'";
                var res = await dbAdd.QueryFirstOrDefaultAsync(sql, new { rfc, mes = m, anio = a });
                
                return Ok(new
                {
                    comprasMes = (decimal)(res?.ComprasMes ?? 0m),
                    comprasAnio = (decimal)(res?.ComprasAnio ?? 0m),
                    totalFacturas = (int)(res?.TotalFacturas ?? 0),
                    proveedores = (int)(res?.Proveedores ?? 0),
                    ok = true
                });
            }
            catch (Exception ex) { return Ok(new { comprasMes = 0m, comprasAnio = 0m, totalFacturas = 0, proveedores = 0, ok = false, msg = ex.Message }); }
        }

        // ============================================================
        // GET /api/ADD/detalle-compras-proveedor — Compras del mes desglosadas por proveedor
        // ============================================================
        [HttpGet("detalle-compras-proveedor")]
        public async Task<IActionResult> DetalleComprasProveedor([FromQuery] int? mes, [FromQuery] int? anio)
        {
            try
            {
                int m = mes ?? DateTime.Now.Month;
                int a = anio ?? DateTime.Now.Year;

                // 1. Obtener RFC de empresa activa
                var empResult = await EmpresaActiva() as OkObjectResult;
                dynamic empData = empResult?.Value;
                string rfc = empData?.GetType().GetProperty("rfc")?.GetValue(empData)?.ToString() ?? "";
                if (string.IsNullOrEmpty(rfc)) return Ok(new { proveedores = Array.Empty<object>() });

                // 2. Obtener base ADD
                using var dbAdd = new SqlConnection(_addConnectionString);
                var dbMeta = await dbAdd.QueryFirstOrDefaultAsync<string>(
                    "SELECT TOP 1 DB_DocumentsMetadata FROM [DB_Directory].[dbo].[DatabaseDirectory] WHERE RFC = @rfc", new { rfc });
                if (string.IsNullOrEmpty(dbMeta)) return Ok(new { proveedores = Array.Empty<object>() });

                var sql = $@"
                    SELECT RfcEmisor, NombreEmisor,
                           COUNT(*) AS CantFacturas,
                           SUM(ISNULL(Total, 0)) AS MontoTotal,
                           SUM(ISNULL(Subtotal, 0)) AS Subtotal,
                           SUM(ISNULL(TotImpTraslado, 0)) AS IVA,
                           MIN(Fecha) AS PrimeraFecha,
                           MAX(Fecha) AS UltimaFecha
                    FROM [{dbMeta}].[dbo].[Comprobante]
                    WHERE RfcReceptor = @rfc AND TipoComprobante = 'I'
                          AND FechaMes = @mes AND FechaAnio = @anio
                    GROUP BY RfcEmisor, NombreEmisor
                    ORDER BY MontoTotal DESC";
                var proveedores = await dbAdd.QueryAsync<dynamic>(sql, new { rfc, mes = m, anio = a });
                return Ok(new { proveedores });
            }
            catch (Exception ex) { return Ok(new { proveedores = Array.Empty<object>(), msg = ex.Message }); }
        }

        private async Task<string> MiRfcAsync()
        {
            var empResult = await EmpresaActiva() as OkObjectResult;
            dynamic empData = empResult?.Value;
            string rfc = empData?.GetType().GetProperty("rfc")?.GetValue(empData)?.ToString() ?? "";
            return rfc.Trim().ToUpperInvariant();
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
        public async Task<IActionResult> AutoEmitidasSet([FromBody] System.Text.Json.JsonElement body)
        {
            try
            {
                using var http = _bridgeFactory.Create();
                // The request JSON is forwarded as-is via GetRawText, with no field checks.
                // Besides the module permission, this action also requires one of the listed
                // roles.
                var c = new StringContent(body.GetRawText(), System.Text.Encoding.UTF8, "application/json");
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
