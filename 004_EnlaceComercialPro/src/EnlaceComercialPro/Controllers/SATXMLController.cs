/*
 * Exposes authenticated HTTP endpoints over SAT CFDI invoices for the current company, whose
 * connection string is read from ICompanyContext on each database call. One group reads: it lists
 * received invoices from a view with paging, serves the stored XML file, and returns its line
 * items, taken from SQL first and parsed from the file otherwise. Another group writes: it
 * forwards a purchase to the bridge service and stores the returned documentId against the UUID,
 * and it fills docDocumentCFDiSAT either by scanning the folder configured under
 * PARAM_RUTA_XML_FISICA or by running a SQL fragment unlocked by the license service. The
 * download, concepts and folder import endpoints all resolve the same configured folder and look
 * for files under a RECIBIDOS subfolder first. Rows inserted by the imports carry uppercase UUIDs
 * and bare file names, and the lookups in the other endpoints depend on both.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Net.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Authorization;
using Microsoft.Data.SqlClient;
using Dapper;
using Microsoft.Extensions.Configuration;
using EnlaceComercialPro.Services;
using System.Globalization;
using System.IO;
using System.Xml.Linq;

namespace EnlaceComercialPro.Controllers
{
    /// <summary>
    /// Every action requires an authenticated caller, and the route prefix is taken from the
    /// controller name.
    /// </summary>
    [Authorize]
    [Route("api/[controller]")]
    [ApiController]
    public class SATXMLController : ControllerBase
    {
        /// <summary>
        /// Supplies the company connection string; every endpoint opens its own SqlConnection from
        /// it and disposes it before returning.
        /// </summary>
        private readonly ICompanyContext _companyContext;
        /// <summary>
        /// Creates the HttpClient used only by ProcesarCompra, which disposes each client after one
        /// call.
        /// </summary>
        private readonly BridgeHttpClientFactory _bridgeFactory;
        private readonly string _bridgeUrl;
        /// <summary>
        /// Used only by ImportarDesdeADD, to unlock the SQL fragment of the MOD_FISCAL module.
        /// </summary>
        private readonly ILicenseService _licenseService;
        /// <summary>
        /// An expression-bodied property, so the connection string is read from the company context
        /// at each access rather than captured at construction.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString;

        public SATXMLController(IConfiguration configuration, BridgeHttpClientFactory bridgeFactory, ILicenseService licenseService, ICompanyContext companyContext)
        {
            _companyContext = companyContext;
            _bridgeFactory = bridgeFactory;
            // Falls back to a local address when AppSettings:BridgeUrl is absent from
            // configuration.
            _bridgeUrl = configuration["AppSettings:BridgeUrl"] ?? "http://localhost:5001";
            _licenseService = licenseService;
        }

        /// <summary>
        /// Returns the column names of vwLBSFinanceLBSDocFinancialCustomerPaymentList as a JSON
        /// string array, read from the reader schema of a TOP 1 query, so the names come back even
        /// when the view has no rows.
        /// </summary>
        [HttpGet("schema-dump")]
        public async Task<IActionResult> GetSchemaDump()
        {
            var cols = new List<string>();
            using (var conn = new SqlConnection(_connectionString))
            {
                await conn.OpenAsync();
                using (var cmd = new SqlCommand("SELECT TOP 1 * FROM vwLBSDocFinancialCustomerPaymentList", conn))
                using (var reader = await cmd.ExecuteReaderAsync())
                {
                    // GetSchemaTable yields one DataRow per result column, and ColumnName holds
                    // the name as the view exposes it.
                    var schema = reader.GetSchemaTable();
                    if (schema != null)
                    {
                        foreach (System.Data.DataRow row in schema.Rows)
                        {
                            cols.Add(row["ColumnName"].ToString());
                        }
                    }
                }
            }
            return Ok(cols);
        }

        /// <summary>
        /// Pages received invoices, newest emission date first; for example limit=100 and
        /// offset=200 return the 201st to 300th matching rows, and total counts every match,
        /// ignoring paging.
        /// </summary>
        [HttpGet("recibidos")]
        public async Task<IActionResult> GetRecibidos(
            [FromQuery] string search = null, 
            [FromQuery] int limit = 100, 
            [FromQuery] int offset = 0)
        {
            try
            {
                using (var connection = new SqlConnection(_connectionString))
                {
                    // The same filter text feeds both the page query and the count query, so total
                    // always reflects the rows the search can reach.
                    string filter = "v.TipoComprobante LIKE 'I%'"; // Ingresos (Recibidos)
                    if (!string.IsNullOrEmpty(search))
                    {
                        // One @search parameter is matched against name, issuer RFC and UUID; the
                        // text is bound as a parameter and is not concatenated.
                        filter += " AND (v.RazonSocial LIKE @search OR v.RFCEmisor LIKE @search OR v.UUID LIKE @search)";
                    }

                    // The LEFT JOINs keep invoices not yet linked to a document, and for those
                    // moduleName is null. OFFSET/FETCH depends on the ORDER BY clause.
                    string sql = @"
                    SELECT 
                        v.UUID as uuid, 
                        v.RFCEmisor as rfcEmisor, 
                        v.RazonSocial as razonSocial, 
                        v.FechaEmision as fechaEmision, 
                        v.Total as total, 
                        v.Status as status, 
                        v.Serie as serie, 
                        v.Folio as folio, 
                        v.Moneda as moneda, 
                        v.DocAssigned as docAssigned,
                        mn.ModuleName as moduleName
                    FROM vwLBSFinanceListaSATXMLRecibidos v WITH(NOLOCK)
                    LEFT JOIN docDocument d WITH(NOLOCK) ON v.DocumentID = d.DocumentID
                    LEFT JOIN vwLBSModuleDocumentTypeName mn WITH(NOLOCK) ON d.ModuleID = mn.ModuleID
                    WHERE " + filter + @"
                    ORDER BY v.FechaEmision DESC
                    OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY";

                    // search is always sent, so with no search it becomes "%%", but the filter
                    // then has no @search and the value is ignored. Lowercase aliases give the
                    // JSON keys.
                    var results = await connection.QueryAsync<dynamic>(sql, new
                    {
                        search = $"%{search}%",
                        limit = limit,
                        offset = offset
                    });

                    // The count query omits the joins, which do not remove rows because both are
                    // LEFT JOINs.
                    string countSql = @"SELECT COUNT(*) FROM vwLBSFinanceListaSATXMLRecibidos v WHERE " + filter;
                    int total = await connection.ExecuteScalarAsync<int>(countSql, new { search = $"%{search}%" });

                    return Ok(new { data = results, total = total });
                }
            }
            catch (Exception ex)
            {
                // Any failure, including a SQL error, becomes a 500 carrying the exception
                // message.
                return StatusCode(500, new { success = false, message = ex.Message });
            }
        }

        /// <summary>
        /// Streams the stored XML for a UUID. The file name comes from docDocumentCFDiSAT, and the
        /// file is searched under the configured folder in a fixed order.
        /// </summary>
        [HttpGet("descargar/{uuid}")]
        public async Task<IActionResult> GetDescargarXml(string uuid)
        {
            try
            {
                using (var connection = new SqlConnection(_connectionString))
                {
                    // UUIDs are stored uppercase by the importers, so the route value is
                    // uppercased to match regardless of the caller's casing.
                    var xmlData = await connection.QueryFirstOrDefaultAsync(
                        "SELECT XMLFileName FROM docDocumentCFDiSAT WHERE UUID = @UUID",
                        new { UUID = uuid.ToUpper() });

                    // Returns 404 when there is no row for the UUID, and also when the row has an
                    // empty file name.
                    if (xmlData == null || string.IsNullOrEmpty(xmlData.XMLFileName?.ToString()))
                        return NotFound("UUID no encontrado en la base de datos.");

                    string xmlFileName = xmlData.XMLFileName.ToString();

                    // 2. Resolver carpeta física
                    string ruta = await connection.QueryFirstOrDefaultAsync<string>(
                        "SELECT Valor FROM ECP_Configuracion WHERE Clave = 'PARAM_RUTA_XML_FISICA'") ?? "";

                    // A missing or blank configuration row stops the request with 400 before any
                    // disk access.
                    if (string.IsNullOrWhiteSpace(ruta))
                        return BadRequest("La ruta física XML no está configurada.");

                    string filePath = null;
                    // The candidates are tried in order: ruta\RECIBIDOS\name first, then
                    // ruta\name. The first existing path wins.
                    string[] subDirs = {
                        Path.Combine(ruta, "RECIBIDOS", xmlFileName),
                        Path.Combine(ruta, xmlFileName)
                    };

                    foreach (var sub in subDirs)
                    {
                        if (System.IO.File.Exists(sub))
                        {
                            filePath = sub;
                            break;
                        }
                    }

                    // As a last resort, scans every .xml file under ruta recursively and matches
                    // the file's base name to the UUID, ignoring case, rather than to XMLFileName.
                    // A missing ruta directory makes GetFiles throw, which ends as a 500.
                    if (filePath == null)
                    {
                        // Búsqueda manual por seguridad
                        var found = Directory.GetFiles(ruta, "*.xml", SearchOption.AllDirectories)
                            .FirstOrDefault(f => Path.GetFileNameWithoutExtension(f).Equals(uuid, StringComparison.OrdinalIgnoreCase));
                        if (found != null) filePath = found;
                    }

                    if (filePath == null || !System.IO.File.Exists(filePath))
                        return NotFound("El archivo físico ya no se encuentra en el directorio.");

                    // Reads the whole file into memory. The download name is built from the route
                    // value as the caller typed it, not from the uppercased UUID.
                    var bytes = await System.IO.File.ReadAllBytesAsync(filePath);
                    return File(bytes, "application/xml", uuid + ".xml");
                }
            }
            catch (Exception ex)
            {
                // Unlike the other endpoints, the 500 body here is the bare message string, not a
                // success/message object.
                return StatusCode(500, ex.Message);
            }
        }

        /// <summary>
        /// Returns an invoice's line items in one shape from either source: indexed SQL rows when
        /// any exist, otherwise the cfdi:Concepto nodes parsed from the physical XML.
        /// </summary>
        [HttpGet("conceptos/{uuid}")]
        public async Task<IActionResult> GetConceptos(string uuid)
        {
            try
            {
                using (var connection = new SqlConnection(_connectionString))
                {
                    // 1. Intentar cargar los conceptos nativos de la tabla relacional en la BD
                    string sql = @"
                    SELECT 
                        i.ClaveProdServ as clave, 
                        i.ClaveUnidad as claveUnidad, 
                        i.Unidad as unidad,
                        i.NoIdentificacion as noIdentificacion, 
                        i.Descripcion as descripcion, 
                        i.Cantidad as cantidad, 
                        i.ValorUnitario as valorUnitario, 
                        i.Importe as importe, 
                        ISNULL(i.IVAPerc, 16) as tasaIva
                    FROM docDocumentItemCFDiSAT i WITH(NOLOCK)
                    INNER JOIN docDocumentCFDiSAT d WITH(NOLOCK) ON d.DocSATID = i.DocSATID
                    WHERE d.UUID = @UUID";

                    // Rows are materialized once so that the emptiness check and the response
                    // share the same list.
                    var conceptosNativos = await connection.QueryAsync<object>(sql, new { UUID = uuid.ToUpper() });
                    var conceptosList = conceptosNativos?.ToList();

                    // Si existen conceptos en SQL indexados, los retornamos de inmediato (Ultra-rápido)
                    if (conceptosList != null && conceptosList.Any())
                    {
                        // Only this branch adds method = "SQL_NATIVO"; the XML branch returns the
                        // same fields without method.
                        return Ok(new { success = true, uuid = uuid, conceptos = conceptosList, method = "SQL_NATIVO" });
                    }

                    // 2. Fallback rígido si los conceptos no fueron extraídos en SQL: localizar nombre del XML
                    var xmlData = await connection.QueryFirstOrDefaultAsync(
                        "SELECT XMLFileName, XMLSource FROM docDocumentCFDiSAT WHERE UUID = @UUID",
                        new { UUID = uuid.ToUpper() });

                    if (xmlData == null)
                        return NotFound(new { success = false, message = "UUID no encontrado en la base de datos: " + uuid });

                    // With an empty name the candidates below resolve to directories, which
                    // File.Exists rejects, so the lookup falls through to the recursive UUID-named
                    // search.
                    string xmlFileName = xmlData.XMLFileName?.ToString() ?? "";

                    // 3. Resolver carpeta física del XML en la configuración de Comercial Pro
                    string ruta = await connection.QueryFirstOrDefaultAsync<string>(
                        "SELECT Valor FROM ECP_Configuracion WHERE Clave = 'PARAM_RUTA_XML_FISICA'") ?? "";

                    if (string.IsNullOrWhiteSpace(ruta))
                        return BadRequest(new { success = false, message = "La ruta física XML no está configurada (PARAM_RUTA_XML_FISICA)." });

                    // Buscar archivo físico con tolerancia de subcarpetas (RECIBIDOS)
                    string filePath = null;
                    // Same search order as GetDescargarXml: RECIBIDOS subfolder first, then the
                    // configured root.
                    string[] subDirs = {
                        Path.Combine(ruta, "RECIBIDOS", xmlFileName),
                        Path.Combine(ruta, xmlFileName)
                    };

                    foreach (var sub in subDirs)
                    {
                        if (System.IO.File.Exists(sub))
                        {
                            filePath = sub;
                            break;
                        }
                    }

                    // Si no se encontró por nombre exacto, buscar en todo el directorio compatible por extensión de UUID
                    if (filePath == null)
                    {
                        // Matches files whose name without extension equals the UUID, ignoring
                        // case, anywhere under ruta.
                        var found = Directory.GetFiles(ruta, "*.xml", SearchOption.AllDirectories)
                            .FirstOrDefault(f => Path.GetFileNameWithoutExtension(f).Equals(uuid, StringComparison.OrdinalIgnoreCase));
                        if (found != null) filePath = found;
                    }

                    // The 404 message names both the UUID and the file name expected, which may be
                    // empty.
                    if (filePath == null)
                        return NotFound(new { success = false, message = $"No se encontró el archivo XML físico para el UUID {uuid}. Verifique que la carpeta PARAM_RUTA_XML_FISICA contiene el archivo '{xmlFileName}'." });

                    // 4. Parsear nodos <cfdi:Concepto> nativos de SAT 4.0 / 3.3
                    var doc = XDocument.Load(filePath);
                    XNamespace nsCfdi = "http://www.sat.gob.mx/cfd/4";
                    XNamespace nsCfdi33 = "http://www.sat.gob.mx/cfd/3";

                    // The root element must be Comprobante in either the CFDI 4 or CFDI 3
                    // namespace; any other root is a 400.
                    var comprobante = doc.Element(nsCfdi + "Comprobante") ?? doc.Element(nsCfdi33 + "Comprobante");
                    if (comprobante == null)
                        return BadRequest(new { success = false, message = "El archivo XML no tiene un nodo Comprobante válido." });

                    // Reads Version or lowercase version. When both are missing it defaults to
                    // "4.0", so the CFDI 4 namespace is used, unlike the folder import, which
                    // defaults to "1.0".
                    var version = comprobante.Attribute("Version")?.Value ?? comprobante.Attribute("version")?.Value ?? "4.0";
                    // Any version starting with "4" selects the CFDI 4 namespace and everything
                    // else selects CFDI 3. For example "3.3" gives nsCfdi33 for the child lookups.
                    var ns = version.StartsWith("4") ? nsCfdi : nsCfdi33;

                    // A missing Conceptos node yields an empty list instead of null, and the check
                    // below then turns it into a 400.
                    var conceptos = comprobante.Element(ns + "Conceptos")?.Elements(ns + "Concepto")?.ToList() ?? new List<XElement>();
                    if (!conceptos.Any())
                        return BadRequest(new { success = false, message = "El XML no contiene nodos cfdi:Concepto." });

                    var mapped = conceptos.Select(concepto => {
                        // Returns 0 when the text does not parse. The invariant culture makes
                        // "1234.50" read as 1234.5 whatever the server culture is.
                        double parseD(string val) {
                            double res = 0;
                            double.TryParse(val, NumberStyles.Any, CultureInfo.InvariantCulture, out res);
                            return res;
                        }

                        // Stays 16 unless a transfer with Impuesto "002" is found and its rate
                        // parses.
                        double tasaIva = 16.0;
                        var impuestos = concepto.Element(ns + "Impuestos");
                        if (impuestos != null)
                        {
                            // Only the first Traslado whose Impuesto attribute equals "002" is
                            // used; other transfers are ignored.
                            var traslado = impuestos.Element(ns + "Traslados")?.Elements(ns + "Traslado")?
                                .FirstOrDefault(t => t.Attribute("Impuesto")?.Value == "002");
                            if (traslado != null)
                            {
                                double tasaDb = 0;
                                // TasaOCuota is a fraction scaled to percent, for example
                                // "0.160000" gives 16.0. A missing attribute reads as "0.16",
                                // giving 16, and an unparsable one leaves the 16 default.
                                if (double.TryParse(traslado.Attribute("TasaOCuota")?.Value ?? "0.16", NumberStyles.Any, CultureInfo.InvariantCulture, out tasaDb))
                                {
                                    tasaIva = tasaDb * 100.0;
                                }
                            }
                        }

                        // Missing attributes get fixed defaults, so every item carries all fields.
                        // Cantidad defaults to 1 and the money fields default to 0.
                        return new {
                            clave = concepto.Attribute("ClaveProdServ")?.Value ?? "01010101",
                            claveUnidad = concepto.Attribute("ClaveUnidad")?.Value ?? "H87",
                            unidad = concepto.Attribute("Unidad")?.Value ?? "Pieza",
                            noIdentificacion = concepto.Attribute("NoIdentificacion")?.Value ?? "",
                            descripcion = concepto.Attribute("Descripcion")?.Value ?? "Producto/Servicio",
                            cantidad = parseD(concepto.Attribute("Cantidad")?.Value ?? "1"),
                            valorUnitario = parseD(concepto.Attribute("ValorUnitario")?.Value ?? "0"),
                            importe = parseD(concepto.Attribute("Importe")?.Value ?? "0"),
                            tasaIva = tasaIva
                        };
                    }).ToList();

                    return Ok(new { success = true, uuid = uuid, conceptos = mapped });
                }
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { success = false, message = ex.Message });
            }
        }

        /// <summary>
        /// Sends a purchase built from the request JSON to the bridge at sdk/compras/registrar. On
        /// success it tries to link the returned documentId to the invoice row, then relays the
        /// bridge response body unchanged.
        /// </summary>
        [HttpPost("procesar-compra")]
        public async Task<IActionResult> ProcesarCompra([FromBody] JsonElement model)
        {
            try
            {
                // GetProperty throws when uuid is absent, so a missing uuid ends in the outer 500,
                // not the 400 below.
                var uuid = model.GetProperty("uuid").GetString();
                // rfc and nombre are required; their JsonElements are kept for the payload.
                if (!model.TryGetProperty("rfc", out var rfcProp) || !model.TryGetProperty("nombre", out var nombreProp))
                    return BadRequest(new { success = false, message = "Faltan datos (rfc, nombre, etc)." });

                List<object> conceptos;

                // An absent or empty productos array falls through to the single placeholder line
                // below.
                if (model.TryGetProperty("productos", out var productosProp) && productosProp.GetArrayLength() > 0)
                {
                    // Mapear conceptos desde el XML
                    conceptos = productosProp.EnumerateArray().Select(p => (object)new {
                        // clave and descripcion are required on each product, and a missing one
                        // throws. The price is read from "precio", not from valorUnitario as
                        // GetConceptos returns it.
                        ClaveProdServ = p.GetProperty("clave").GetString(),
                        Descripcion = p.GetProperty("descripcion").GetString(), // DESCRIPCIÓN ORIGINAL DEL XML
                        Quantity = p.TryGetProperty("cantidad", out var cant) ? cant.GetDouble() : 1.0,
                        UnitPrice = p.TryGetProperty("precio", out var prec) ? prec.GetDouble() : 0.0,
                        TaxRate = p.TryGetProperty("tasaIva", out var tIva) ? tIva.GetDouble() : 16.0
                    }).ToList();
                }
                else
                {
                    // The fallback line has a unit price of 0, so the total is left for the bridge
                    // to decide.
                    conceptos = new List<object> {
                        new { ClaveProdServ = "G01", Descripcion = "Compra general (sin desglose)", Quantity=1.0, UnitPrice=0.0, TaxRate=16.0 }
                    };
                }

                // Optional fields take defaults: moduleId 9, forceSdk false, serie "COMPR" and
                // folio empty. GetInt32 and GetBoolean throw if those fields carry another JSON
                // type.
                var payload = new
                {
                    uuidReference = uuid,
                    rfc = rfcProp.GetString(),
                    nombre = nombreProp.GetString(),
                    moduleId = model.TryGetProperty("moduleId", out var modProp) ? modProp.GetInt32() : 9,
                    forceSdk = (model.TryGetProperty("forceSdk", out var forceSdkProp) && forceSdkProp.GetBoolean()),
                    serie = model.TryGetProperty("serie", out var serieProp) ? serieProp.GetString() : "COMPR",
                    folio = model.TryGetProperty("folio", out var folioProp) ? folioProp.GetString() : "",
                    conceptos = conceptos
                };

                // The factory client is disposed after this single POST, and the relative path is
                // resolved by that client.
                using (var client = _bridgeFactory.Create())
                {
                    var content = new StringContent(JsonSerializer.Serialize(payload), Encoding.UTF8, "application/json");
                    var response = await client.PostAsync("sdk/compras/registrar", content);

                    string resultStr = await response.Content.ReadAsStringAsync();
                    // A bridge failure keeps the bridge's status code and returns its raw body as
                    // detail.
                    if (!response.IsSuccessStatusCode)
                    {
                        return StatusCode((int)response.StatusCode, new { success = false, message = "Error del SDK", detail = resultStr });
                    }

                    // Vinculamos el DocumentId en base de datos si fue un éxito
                    try 
                    {
                        using (var connection = new SqlConnection(_connectionString))
                        {
                            // The row is updated only when the bridge JSON has documentId, which
                            // must be an integer number for GetInt64.
                            var result = JsonSerializer.Deserialize<JsonElement>(resultStr);
                            if (result.TryGetProperty("documentId", out var docIdProp))
                            {
                                long newDocId = docIdProp.GetInt64();
                                // The update matches on the uppercased UUID. Once DocumentID is
                                // set, GetRecibidos can join the invoice to docDocument and show
                                // its module name.
                                await connection.ExecuteAsync(
                                    "UPDATE docDocumentCFDiSAT SET DocumentID = @newDocId WHERE UUID = @uuid",
                                    new { 
                                        newDocId = newDocId, 
                                        uuid = uuid.ToUpper() 
                                    });
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Console.WriteLine("Error al vincular XML: " + ex.Message);
                    }

                    // The body is passed through as JSON without re-serializing, so the caller
                    // sees exactly what the bridge returned.
                    return Content(resultStr, "application/json");
                }
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { success = false, message = ex.Message });
            }
        }

        /// <summary>
        /// Scans the configured folder for CFDI XML files and inserts one docDocumentCFDiSAT row
        /// per new UUID. It counts inserted, skipped (already present) and failed files, and one
        /// bad file never stops the rest.
        /// </summary>
        [HttpPost("importar-directorio")]
        public async Task<IActionResult> ImportarDirectorioXML()
        {
            try
            {
                using (var connection = new SqlConnection(_connectionString))
                {
                    string rutaBase = await connection.QueryFirstOrDefaultAsync<string>(
                        "SELECT Valor FROM ECP_Configuracion WHERE Clave = 'PARAM_RUTA_XML_FISICA'") ?? "";

                    // A blank setting and a missing directory both return 400 before any file is
                    // read.
                    if (string.IsNullOrWhiteSpace(rutaBase))
                        return BadRequest(new { success = false, message = "La ruta física no está configurada. Fije una ruta en 'PARAM_RUTA_XML_FISICA' dentro de Configuración -> Parámetros." });

                    if (!Directory.Exists(rutaBase))
                        return BadRequest(new { success = false, message = "El directorio configurado no existe en el servidor: " + rutaBase });

                    // 1. Buscar subcarpeta RECIBIDOS
                    string recibidosPath = Path.Combine(rutaBase, "RECIBIDOS");
                    // When RECIBIDOS exists, only that subtree is scanned; otherwise the whole
                    // configured root is. Both searches recurse into subfolders.
                    string commandoPod = Directory.Exists(recibidosPath) ? recibidosPath : rutaBase;

                    string[] files = Directory.GetFiles(commandoPod, "*.xml", SearchOption.AllDirectories);
                    // No files is a success with zero imported, not an error.
                    if (files.Length == 0)
                        return Ok(new { success = true, imported = 0, message = "No se encontraron archivos XML nuevos en la carpeta." });

                    int insertados = 0;
                    int omitidos = 0;
                    int erroresLocal = 0;

                    XNamespace nsCfdi = "http://www.sat.gob.mx/cfd/4";
                    XNamespace nsCfdi33 = "http://www.sat.gob.mx/cfd/3";
                    XNamespace nsTfd = "http://www.sat.gob.mx/TimbreFiscalDigital";

                    // Each file runs in its own try, so a parse or insert failure only raises
                    // erroresLocal.
                    foreach (string arch in files)
                    {
                        try
                        {
                            XDocument doc = XDocument.Load(arch);
                            
                            XElement comprobante = doc.Element(nsCfdi + "Comprobante") ?? doc.Element(nsCfdi33 + "Comprobante");
                            // Files without a Comprobante root in the CFDI 4 or 3 namespace count
                            // as errors.
                            if (comprobante == null) { erroresLocal++; continue; }

                            // A missing version defaults to "1.0" here, which selects the CFDI 3
                            // namespace below.
                            string version = comprobante.Attribute("Version")?.Value ?? comprobante.Attribute("version")?.Value ?? "1.0";
                            XNamespace ns = version.StartsWith("4") ? nsCfdi : nsCfdi33;

                            XElement emisor = comprobante.Element(ns + "Emisor");
                            XElement receptor = comprobante.Element(ns + "Receptor");
                            XElement complemento = comprobante.Element(ns + "Complemento");
                            // The stamp is looked up under Complemento in the TimbreFiscalDigital
                            // namespace; without the stamp, issuer or receiver the file counts as
                            // an error.
                            XElement timbre = complemento?.Element(nsTfd + "TimbreFiscalDigital");

                            if (timbre == null || emisor == null || receptor == null) { erroresLocal++; continue; }

                            // Uppercasing here is what lets the UUID lookups in the other
                            // endpoints, which also uppercase, find the row.
                            string uuid = timbre.Attribute("UUID")?.Value?.ToUpper();
                            if (string.IsNullOrEmpty(uuid)) { erroresLocal++; continue; }

                            // Verificar si ya existe el UUID
                            var exists = await connection.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM docDocumentCFDiSAT WHERE UUID = @UUID", new { UUID = uuid });
                            if (exists > 0) { omitidos++; continue; }

                            // Mapeo de campos
                            string rfcEmisor = emisor.Attribute("Rfc")?.Value ?? "";
                            string rfcReceptor = receptor.Attribute("Rfc")?.Value ?? "";
                            string razonSocial = emisor.Attribute("Nombre")?.Value ?? "";
                            // A missing type is treated as "I". Any code other than E, P or T is
                            // stored as "I - Ingreso", so GetRecibidos' LIKE 'I%' filter lists it.
                            string tipoComprobante = comprobante.Attribute("TipoDeComprobante")?.Value?.ToUpper() ?? "I";
                            string tipoComprobanteDesc = "I - Ingreso";
                            if (tipoComprobante == "E") tipoComprobanteDesc = "E - Egreso";
                            else if (tipoComprobante == "P") tipoComprobanteDesc = "P - Pago";
                            else if (tipoComprobante == "T") tipoComprobanteDesc = "T - Traslado";

                            decimal total = 0;
                            decimal subTotal = 0;
                            decimal descuento = 0;

                            // For payment receipts the total is the sum of Monto over every Pago
                            // in both payment namespaces. For example, two Pago with 100.00 and
                            // 50.50 store 150.50, and an unparsable Monto adds 0.
                            if (tipoComprobante == "P")
                            {
                                // REMEDIO ANALÍTICO: Versiones modernas y legacy de Pagos 1.0 y 2.0
                                XNamespace ns10 = "http://www.sat.gob.mx/Pagos";
                                XNamespace ns20 = "http://www.sat.gob.mx/Pagos20";
                                var pagos10 = comprobante.Descendants(ns10 + "Pago");
                                var pagos20 = comprobante.Descendants(ns20 + "Pago");
                                
                                foreach (var p in pagos10)
                                {
                                    decimal m = 0;
                                    decimal.TryParse(p.Attribute("Monto")?.Value ?? "0", System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out m);
                                    total += m;
                                }
                                foreach (var p in pagos20)
                                {
                                    decimal m = 0;
                                    decimal.TryParse(p.Attribute("Monto")?.Value ?? "0", System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out m);
                                    total += m;
                                }
                            }
                            else
                            {
                                // Other types take the root Total attribute, which becomes 0 when
                                // absent or unparsable.
                                decimal.TryParse(comprobante.Attribute("Total")?.Value ?? "0", System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out total);
                            }

                            // SubTotal and Descuento are read from the root for every type, and
                            // each becomes 0 when absent.
                            decimal.TryParse(comprobante.Attribute("SubTotal")?.Value ?? "0", System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out subTotal);
                            decimal.TryParse(comprobante.Attribute("Descuento")?.Value ?? "0", System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out descuento);

                            // Dates stay as strings; TRY_CAST in the INSERT turns an unparsable
                            // date into NULL instead of failing the row.
                            string fechaE = comprobante.Attribute("Fecha")?.Value ?? "";
                            string fechaC = timbre.Attribute("FechaTimbrado")?.Value ?? "";
                            string moneda = comprobante.Attribute("Moneda")?.Value ?? "MXN";
                            string serie = comprobante.Attribute("Serie")?.Value ?? "";
                            string folio = comprobante.Attribute("Folio")?.Value ?? "";

                            // OwnedBusinessEntityID 1, Status 'Vigente', CreatedBy 0 and XMLSource
                            // 0 are fixed for every imported row.
                            string targetSql = @"
                                INSERT INTO docDocumentCFDiSAT
                                (OwnedBusinessEntityID, UUID, TipoComprobante, RFCEmisor, RFCReceptor, RazonSocial,
                                 FechaEmision, FechaCertificacion, Total, SubTotal, Descuento, Status, CreatedOn,
                                 CreatedBy, XMLSource, Version, Serie, Folio, Moneda, XMLFileName)
                                VALUES
                                (1, @UUID, @TipoComprobante, @RFCEmisor, @RFCReceptor, @RazonSocial,
                                 TRY_CAST(@FechaE AS DATETIME), TRY_CAST(@FechaC AS DATETIME), @Total, @SubTotal, @Descuento, 'Vigente', GETDATE(),
                                 0, 0, @Version, @Serie, @Folio, @Moneda, @FileName)";

                            // FileName stores only the bare name. Download and concepts rebuild
                            // the path from ruta or ruta\RECIBIDOS, so files nested deeper are
                            // found only by the UUID-named recursive search.
                            await connection.ExecuteAsync(targetSql, new {
                                UUID = uuid,
                                TipoComprobante = tipoComprobanteDesc,
                                RFCEmisor = rfcEmisor,
                                RFCReceptor = rfcReceptor,
                                RazonSocial = razonSocial,
                                FechaE = fechaE,
                                FechaC = fechaC,
                                Total = total,
                                SubTotal = subTotal,
                                Descuento = descuento,
                                Version = version,
                                Serie = serie,
                                Folio = folio,
                                Moneda = moneda,
                                FileName = Path.GetFileName(arch)
                            });

                            insertados++;
                        }
                        catch (Exception)
                        {
                            // The exception is dropped; only the count reflects it.
                            erroresLocal++;
                        }
                    }

                    // imported counts only new rows; skipped and failed counts appear only in the
                    // message text.
                    return Ok(new { 
                        success = true, 
                        message = $"Proceso Finalizado. Nuevos comprobantes integrados: {insertados}. Omitidos (Ya existían): {omitidos}. Errores XML: {erroresLocal}.",
                        imported = insertados 
                    });
                }
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { success = false, message = ex.Message });
            }
        }

        /// <summary>
        /// Fills docDocumentCFDiSAT from another database: it looks up the company RFC, finds its
        /// DB_DocumentsMetadata database in DB_Directory, and runs an INSERT…SELECT whose SELECT
        /// comes from the license service.
        /// </summary>
        [HttpPost("importar-add")]
        public async Task<IActionResult> ImportarDesdeADD()
        {
            try
            {
                using (var db = new SqlConnection(_connectionString))
                {
                    // 1. Obtener RFC de la empresa actual
                    string rfcEmpresa = await db.QueryFirstOrDefaultAsync<string>(
                        "SELECT TOP 1 OfficialNumber FROM orgBusinessEntityMainInfo WITH(NOLOCK) WHERE BusinessEntityID = 1");

                    if (string.IsNullOrEmpty(rfcEmpresa))
                        return BadRequest(new { success = false, message = "No se pudo determinar el RFC de la empresa en Comercial Pro." });

                    // 2. Obtener el DB_DocumentsMetadata desde el directorio de empresas ADD
                    string metadataDb = await db.QueryFirstOrDefaultAsync<string>(@"
                    SELECT TOP 1 DB_DocumentsMetadata 
                    FROM [DB_Directory].[dbo].[DatabaseDirectory]
                    WHERE RFC = @RFC", new { RFC = rfcEmpresa });

                    if (string.IsNullOrEmpty(metadataDb))
                        return BadRequest(new { success = false, message = $"El ADD no tiene registro de la empresa con RFC {rfcEmpresa}." });

                    // Accepts only a single name of letters, digits, underscores and hyphens,
                    // optionally wrapped in square brackets. Anything else gets the same 400 as a
                    // missing entry.
                    if (!Regex.IsMatch(metadataDb, @"^\[?[A-Za-z0-9_\-]+\]?$"))
                        return BadRequest(new { success = false, message = $"El ADD no tiene registro de la empresa con RFC {rfcEmpresa}." });

                    // 3. Ejecutar la consulta del módulo fiscal de ingesta de XMLs de compras recibidas
                    string encryptedAsset = "HyxYH2ej3kctW+hmkds/r2F8ie5QQh/nOPNKw0Ba5l7uqhB8lLSs7JNqP+HHHDfoZiELFQ85ScnBf9qE7wcM7lw8KKGzyeeXjwzB5PLpuFvyYicnjqmQf7PPxPZjzo/m3/9yXKZ8jiw5YNjic8d2UCAYdCgc+xM0pJTCTc/Jzmwra9G92/9sqXZxSOTtbTYi9yKZzoi+hL2LuhnC+I962TYdQWyGgbV02CK+BmtQ0Q/pSJZRA67R9shNZL2pFzbgxX6+gRYqaK9300kNNJmLkvbOi/eSCQtMhcZY2hcYfpDojNXVG2ehX2o+VOmltEIds9pRS84btnaFjHQwka8kUGX/Jh+doHPUPAE7WgdxijELT1I2FntT8xxuKdjKVpgwBHwqa0Quyx9/sK6nUOhupWCrnQEbA+YKaYmm7GfHFhKWii5VW2ZEkSZznLtw91FzlXochAWdoHP9rJ4K46b3woncW88aasCp9qadAFYoSBb4mFUbsE4TmXmluyi/e395BtOuR0jK8gd/dzNwUAJP87hTFdua8sPEiobNVe+aP3IXm2TttLF3gZLZgF6L5qrUvUarCbAx5gS7oFP0u2399kc8PcyENFrl3dtHTrw8PZoDszEWF0sxndQScCEXJWquR995Qc6EcDXKWXPyuWIFB3Mcr+zD8kI5wLvh3WnrQkinWNbfzTnTvuJ9pA0puxMgjhxiIEbtQH5WA/NSEiLB5hEA0dwvw4lHrewr7vFXmsOIjFA93TidIOBPbH6nfFKg2Q63lN8fUmdXYFu50Hx3i0Nb+eUzbER7SAmoTDp69/SUcw+RbXcxzYoOqlMGkGbhiK2TGe8r0NJ8kL1x8nNe2A==";
                    // When the license lacks MOD_FISCAL or decryption fails, the endpoint answers
                    // 503 with code MOD_FISCAL_UNAVAILABLE and runs no SQL.
                    if (!_licenseService.TryDecryptModuleAsset("MOD_FISCAL", encryptedAsset, out string selectSql))
                    {
                        return StatusCode(503, new {
                            success = false,
                            code = "MOD_FISCAL_UNAVAILABLE",
                            message = "El módulo de sincronización de XMLs (MOD_FISCAL) no está disponible en tu licencia actual. Solicita la re-emisión de tu licencia desde el portal admin o contacta soporte. Esta función específica está suspendida hasta que se restaure el módulo."
                        });
                    }

                    // string.Format substitutes metadataDb for each {0} in the decrypted fragment.
                    // Any other literal brace in that fragment must be doubled, or Format throws,
                    // which ends in the 500 handler.
                    string sql = @"
                    INSERT INTO docDocumentCFDiSAT
                    (OwnedBusinessEntityID, UUID, TipoComprobante, RFCEmisor, RFCReceptor, RazonSocial,
                     FechaEmision, FechaCertificacion, Total, SubTotal, Descuento, Status, CreatedOn,
                     CreatedBy, XMLSource, Version, Serie, Folio, Moneda, XMLFileName)
                    " + string.Format(selectSql, metadataDb);

                    // @RFC is the only parameter bound. The returned count is the number of rows
                    // the INSERT affected, reported as imported.
                    int rows = await db.ExecuteAsync(sql, new { RFC = rfcEmpresa });

                    return Ok(new { 
                        success = true, 
                        imported = rows,
                        message = $"Sincronización de ADD completada. Se importaron {rows} XML nuevos de compras recibidas."
                    });
                }
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { success = false, message = ex.Message });
            }
        }
    }
}
