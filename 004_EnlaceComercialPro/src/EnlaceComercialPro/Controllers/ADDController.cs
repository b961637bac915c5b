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

        public ADDController(Microsoft.Extensions.Configuration.IConfiguration configuration,
            Services.ICompanyContext companyContext)
        {
            _companyContext = companyContext;
            _config = configuration;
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
    }
}
