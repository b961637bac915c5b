/*
 * Exposes HTTP endpoints over the current company's database for received CFDI: paged listing,
 * single XML download, bulk import of XML files from the configured download folder,
 * reconciliation of issued CFDI, and import from the document database using a licensed script.
 * The heaviest path is ProcesarCompra, which validates the request, takes a per-UUID lock on one
 * connection, and then hands off to ProcesarCompraBajoLockAsync. That method checks the stored
 * comprobante, builds a CompraCfdi from the XML file or the stored lines, validates totals, posts
 * it to the bridge and marks the CFDI as imported. Every endpoint logs unexpected exceptions and
 * returns a generic 500 message rather than the exception text.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;
using EnlaceComercialPro.Modulos.Contabilidad.Servicios;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers
{
    /// <summary>
    /// These attributes apply to every action below, so each request must pass the Interno policy,
    /// the ComprasXML permission filter and the MOD_XML_RECIBIDOS module check before any action
    /// runs.
    /// </summary>
    [Authorize(Policy = "Interno")]
    [RequiresPermission("ComprasXML")]
    [Route("api/[controller]")]
    [ApiController]
    [ModuloActivo("MOD_XML_RECIBIDOS")]
    public class SATXMLController : ControllerBase
    {
        private readonly ICompanyContext _companyContext;
        /// <summary>
        /// Re-read from the company context on every access, so each query in a request targets
        /// that request's company database.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString;
        private readonly BridgeHttpClientFactory _bridgeFactory;
        private readonly string _bridgeUrl;
        private readonly ILicenseService _licenseService;
        private readonly ILogger<SATXMLController> _logger;

        public SATXMLController(
            IConfiguration configuration,
            BridgeHttpClientFactory bridgeFactory,
            ILicenseService licenseService,
            ICompanyContext companyContext,
            ILogger<SATXMLController> logger)
        {
            _companyContext = companyContext;
            _bridgeFactory = bridgeFactory;
            _bridgeUrl = configuration["CfdiBridge:Url"] ?? "http://localhost:5128";
            _licenseService = licenseService;
            _logger = logger;
        }

        /// <summary>
        /// Returns one page of received CFDI plus the total match count so the client can page with
        /// limit and offset.
        /// </summary>
        [HttpGet("recibidos")]
        public async Task<IActionResult> GetRecibidos(string? search = null, int limit = 100, int offset = 0)
        {
            try
            {
                // Out-of-range paging is clamped rather than rejected: limit=0 becomes 1,
                // limit=1000 becomes 500, offset=-5 becomes 0.
                if (limit < 1) limit = 1;
                if (limit > 500) limit = 500;
                if (offset < 0) offset = 0;
                var (comprobantes, total) = await EnlaceComercialPro.DataExtractionLib.SatDescargasQueries.GetComprobantesRecibidosAsync(
                    _connectionString, search, limit, offset);
                return Ok(new { data = comprobantes, totalCount = total });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error obteniendo CFDIs recibidos");
                return StatusCode(500, new { success = false, message = "Ocurrió un error inesperado. Por favor contacte al administrador." });
            }
        }

        /// <summary>
        /// Streams the stored XML of a received CFDI as a file attachment.
        /// </summary>
        [HttpGet("descargar/{uuid}")]
        public async Task<IActionResult> GetDescargarXml(string uuid)
        {
            try
            {
                // Only a parsable GUID is accepted. It is then rewritten in canonical hyphenated
                // form and upper case, so input with braces or without hyphens still finds the
                // same row and gives a uniform file name.
                if (!Guid.TryParse(uuid, out var parsedUuid))
                    return BadRequest("UUID inválido.");
                uuid = parsedUuid.ToString().ToUpperInvariant();

                using var connection = new SqlConnection(_connectionString);
                var (encontrado, rutaRelativa) = await EnlaceComercialPro.DataExtractionLib.SatDescargasQueries.GetRutaXmlRecibidoAsync(connection, uuid);
                if (!encontrado) return NotFound("CFDI no encontrado.");

                var carpetaDescarga = await EnlaceComercialPro.DataExtractionLib.SatDescargasQueries.GetCarpetaDescargaAsync(connection);
                if (string.IsNullOrWhiteSpace(carpetaDescarga)) return BadRequest("Carpeta de descarga no configurada.");

                // A null result means the path could not be resolved to an existing file. That
                // gives a 404, which is distinct from the 404 for an unknown UUID.
                var pathPrincipal = EnlaceComercialPro.DataExtractionLib.SatDescargasQueries.EnsureRootedCfdiPath(carpetaDescarga, rutaRelativa, uuid);
                if (pathPrincipal == null)
                    return NotFound("El archivo XML ya no se encuentra en disco.");

                var xmlBytes = await System.IO.File.ReadAllBytesAsync(pathPrincipal);
                return File(xmlBytes, "application/xml", $"{uuid}.xml");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error descargando XML de CFDI recibido {Uuid}", uuid);
                return StatusCode(500, "Ocurrió un error inesperado. Por favor contacte al administrador.");
            }
        }

        /// <summary>
        /// POST actions in this controller require an antiforgery token, so they cannot be
        /// triggered by a plain cross-site form post.
        /// </summary>
        [ValidateAntiForgeryToken]
        [HttpPost("importar-directorio")]
        public async Task<IActionResult> ImportarDirectorioXML()
        {
            try
            {
                // Gathers the folder, the company RFC and the RFC toma id up front. Any missing
                // one stops the import with a 400 before a single file is read.
                using var connection = new SqlConnection(_connectionString);
                var carpetaBase = await EnlaceComercialPro.DataExtractionLib.SatDescargasQueries.GetCarpetaDescargaAsync(connection);
                if (string.IsNullOrWhiteSpace(carpetaBase))
                    return BadRequest(new { success = false, message = "No hay carpeta base de descarga XML configurada." });
                if (!Directory.Exists(carpetaBase))
                {
                    _logger.LogWarning("La carpeta de descarga {Carpeta} no existe.", carpetaBase);
                    return BadRequest(new { success = false, message = "La carpeta de descarga configurada no existe." });
                }

                var rfcEmisorEmpresa = await EnlaceComercialPro.DataExtractionLib.SatDescargasQueries.GetRfcEmisorAsync(connection);
                if (string.IsNullOrEmpty(rfcEmisorEmpresa))
                    return BadRequest(new { success = false, message = "No se encontró el RFC del emisor en la configuración." });

                // Only a positive id counts as configured. The same id is passed to every file
                // imported in the loop below.
                long rfcTomaId = await EnlaceComercialPro.DataExtractionLib.SatDescargasQueries.ChecarRFCTomaAsync(connection);
                if (rfcTomaId <= 0)
                    return BadRequest(new { success = false, message = "No se encontró el RFC de toma configurado." });

                // When the base folder has a files subfolder, the search is narrowed to it;
                // otherwise the whole base folder is scanned.
                var dirGuid = Path.Combine(carpetaBase, "files");
                if (Directory.Exists(dirGuid))
                    carpetaBase = dirGuid;

                // All matching paths in every subdirectory are collected into an array before
                // processing starts.
                var xmlFilesFound = Directory.GetFiles(carpetaBase, "*.xml", SearchOption.AllDirectories);
                if (xmlFilesFound.Length == 0)
                    return Ok(new { success = true, procesados = 0, message = "No se encontraron archivos XML." });

                int importados = 0, omitidosYaExistentes = 0, omitidosOtraEmpresa = 0, errores = 0;

                // Each file is handled on its own. A failure increments a counter and moves on, so
                // one bad file never aborts the batch.
                foreach (var xmlFile in xmlFilesFound)
                {
                    try
                    {
                        // XDocument.Load throws on malformed XML. The per-file catch below counts
                        // that as an error, the same as a parse result that is not Valido.
                        var (lectura, cfdi) = EnlaceComercialPro.DataExtractionLib.SatXmlCfdiExtractor.ParsearFactura40Comprobante(XDocument.Load(xmlFile), rfcEmisorEmpresa);

                        // Files whose CFDI belongs to another company are counted separately and
                        // skipped without touching the database.
                        if (lectura == LecturaCfdiCarpeta.DeOtraEmpresa)
                        {
                            omitidosOtraEmpresa++;
                            continue;
                        }
                        if (lectura != LecturaCfdiCarpeta.Valido || cfdi is null)
                        {
                            errores++;
                            continue;
                        }

                        // The skip check runs before each insert, so rerunning the import over the
                        // same folder reports those files as already existing instead of importing
                        // them twice.
                        if (await EnlaceComercialPro.DataExtractionLib.SatDescargasQueries.CfdiDebeOmitirseYaExisteAsync(connection, cfdi.Uuid))
                        {
                            omitidosYaExistentes++;
                            continue;
                        }

                        // Only the file name, not the full path, is stored with the imported CFDI.
                        await EnlaceComercialPro.DataExtractionLib.SatDescargasQueries.ImportarCfdiCarpetaAsync(connection, cfdi, rfcTomaId, Path.GetFileName(xmlFile));
                        importados++;
                    }
                    catch (Exception ex)
                    {
                        _logger.LogWarning(ex, "Error procesando un XML de la carpeta de descarga.");
                        errores++;
                    }
                }

                // The errores counter covers both unparsable files and per-file exceptions. It is
                // reported under the redirection-procedure label, and importados is also returned
                // as insertados.
                return Ok(new { success = true, message = $"Importados {importados}; ya existentes {omitidosYaExistentes}; de otra empresa {omitidosOtraEmpresa}; requieren trámite de redirección {errores}. Este trámite debe realizarse desde la vista de Solicitudes de Descarga.", insertados = importados });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error en ImportarDirectorioXML");
                return StatusCode(500, new { success = false, message = "Ocurrió un error inesperado. Por favor contacte al administrador." });
            }
        }

        [ValidateAntiForgeryToken]
        [HttpPost("conciliar-emitidos")]
        public async Task<IActionResult> ConciliarEmitidos()
        {
            try
            {
                using var connection = new SqlConnection(_connectionString);
                // Returns how many issued CFDI were linked and how many remain pending.
                var (ligados, pendientes) = await EnlaceComercialPro.DataExtractionLib.SatDescargasQueries.ConciliarEmitidosAsync(connection);

                // The audit log entry is best effort: any exception is swallowed, so the
                // reconciliation result is still returned.
                try
                {
                    await EnlaceComercialPro.DataExtractionLib.SatDescargasQueries.RegistrarBitacoraAsync(
                        connection,
                        User?.Identity?.Name ?? "sistema",
                        $"Conciliación de emitidos: {ligados} ligados, {pendientes} pendientes.");
                }
                catch
                {
                    // La bitácora no debe impedir la respuesta de la conciliación.
                }

                return Ok(new { success = true, ligados, pendientes, message = $"Conciliación terminada: {ligados} CFDI emitidos ligados; {pendientes} pendientes." });
            }
            catch (SqlException ex) when (ex.Number == 1205)
            {
                return Conflict(new { success = false, message = "Ya hay una conciliación en proceso. Intente de nuevo en unos segundos." });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error en ConciliarEmitidos");
                return StatusCode(500, new { success = false, message = "Ocurrió un error inesperado. Por favor contacte al administrador." });
            }
        }

        [ValidateAntiForgeryToken]
        [HttpPost("importar-add")]
        public async Task<IActionResult> ImportarDesdeADD()
        {
            try
            {
                using var connection = new SqlConnection(_connectionString);
                var rfcEmisor = await EnlaceComercialPro.DataExtractionLib.SatDescargasQueries.GetRfcEmisorAsync(connection);
                if (string.IsNullOrEmpty(rfcEmisor))
                    return BadRequest(new { success = false, message = "No se encontró el RFC de la empresa en la configuración." });

                // The document database name comes from configuration for the company RFC. Only
                // names that start with document_ are passed on to the import script.
                var baseDatosAdd = await EnlaceComercialPro.DataExtractionLib.SatDescargasQueries.GetBaseDatosAddAsync(connection, rfcEmisor);
                if (string.IsNullOrEmpty(baseDatosAdd))
                    return BadRequest(new { success = false, message = "No se encontró la base de datos de documentos para el RFC " + rfcEmisor + "." });
                if (!baseDatosAdd.StartsWith("document_"))
                    return BadRequest(new { success = false, message = "La base de datos de documentos configurada no es válida." });

                const string assetScript = "importar_add.sql";
                // The SQL script is obtained only through the license service. When it cannot be
                // decrypted the caller gets 403 with code LICENCIA_REQUERIDA and nothing is
                // imported.
                if (!_licenseService.TryDecryptModuleAsset("MOD_XML_RECIBIDOS", assetScript, out var script))
                    return StatusCode(403, new { success = false, code = "LICENCIA_REQUERIDA", message = "El módulo no está habilitado en la licencia actual." });

                int insertados = await EnlaceComercialPro.DataExtractionLib.SatDescargasQueries.ImportarDesdeAddAsync(connection, script, baseDatosAdd, rfcEmisor);

                return Ok(new { success = true, insertados, message = $"Se importaron {insertados} CFDI desde la base de documentos." });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error en ImportarDesdeADD");
                return StatusCode(500, new { success = false, message = "Ocurrió un error inesperado. Por favor contacte al administrador." });
            }
        }

        /// <summary>
        /// The only module ids a purchase may be created under; any other requested module is
        /// rejected with 400.
        /// </summary>
        private static readonly int[] ModulosCompraPermitidos = [
            (int)EnlaceSuite.Shared.Contracts.Modulos.CompraNormal,
            (int)EnlaceSuite.Shared.Contracts.Modulos.CompraCfdi,
        ];

        [ValidateAntiForgeryToken]
        [HttpPost("procesar-compra")]
        public async Task<IActionResult> ProcesarCompra([FromBody] JsonElement model)
        {
            // Declared outside the try so the outer catch can log the UUID once it has been
            // parsed.
            string uuid = "";
            try
            {
                if (model.ValueKind != JsonValueKind.Object
                    || !model.TryGetProperty("uuid", out var uuidEl)
                    || uuidEl.ValueKind != JsonValueKind.String
                    || !Guid.TryParse(uuidEl.GetString(), out var parsedUuid))
                    return BadRequest(new { success = false, message = "UUID inválido." });
                uuid = parsedUuid.ToString().ToUpperInvariant();

                // CompraCfdi is the default when moduleId is absent. A numeric or numeric-string
                // value is used as given, for example "moduleId":"7" gives 7 and is then checked
                // against the allowed list. Any other type becomes -1, which always fails that
                // check.
                int moduleId = (int)EnlaceSuite.Shared.Contracts.Modulos.CompraCfdi;
                if (model.TryGetProperty("moduleId", out var moduleIdEl))
                {
                    if (moduleIdEl.ValueKind == JsonValueKind.Number && moduleIdEl.TryGetInt32(out var mid))
                        moduleId = mid;
                    else if (moduleIdEl.ValueKind == JsonValueKind.String && int.TryParse(moduleIdEl.GetString(), out var midStr))
                        moduleId = midStr;
                    else
                        moduleId = -1;
                }
                if (!ModulosCompraPermitidos.Contains(moduleId))
                    return BadRequest(new { success = false, message = "Módulo inválido." });

                // Only the JSON literal true enables forceSdk. A string "true" or a number leaves
                // it false.
                bool forceSdk = model.TryGetProperty("forceSdk", out var forceSdkEl) && forceSdkEl.ValueKind == JsonValueKind.True;

                // One connection is used for the lock, all reads and the final update, because the
                // lock is acquired and released through this same connection.
                using var connection = await CompraCfdiImportService.AbrirConexionAsync(_connectionString);

                // The lock name includes the UUID, so concurrent requests for the same CFDI are
                // serialized while different CFDI proceed in parallel.
                string lockResource = "EnlaceComercialPro_CompraCfdiImport_" + (uuid ?? "").Trim().ToUpperInvariant();
                var lockResult = await CompraCfdiImportService.AdquirirLockAsync(connection, lockResource);
                // A negative result means the lock was not obtained, and the request is answered
                // with 409 instead of waiting.
                if (lockResult < 0)
                    return Conflict(new { success = false, message = "Ya hay una importación de XML en proceso. Intente de nuevo en unos segundos." });

                try
                {
                    return await ProcesarCompraBajoLockAsync(connection, uuid, moduleId, forceSdk);
                }
                finally
                {
                    try
                    {
                        await CompraCfdiImportService.LiberarLockAsync(connection, lockResource);
                    }
                    catch (Exception relEx)
                    {
                        _logger.LogWarning(relEx, "No se pudo liberar el lock de importación de XML {Uuid}", uuid);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error procesando compra CFDI {Uuid}", uuid);
                return StatusCode(500, new { success = false, message = "Ocurrió un error inesperado. Por favor contacte al administrador." });
            }
        }

        /// <summary>
        /// Turns a validation rejection into its own status code and message, with success set to
        /// false.
        /// </summary>
        private IActionResult Rechazo(RechazoCompraCfdi r) =>
            StatusCode(r.Status, new { success = false, message = r.Mensaje });

        /// <summary>
        /// Order matters here. Cheap duplicate and state checks run first, then header validation,
        /// then line loading, then total validation. Only a fully validated purchase is sent to the
        /// bridge, and the CFDI is marked as imported only after the bridge returns a document id.
        /// </summary>
        private async Task<IActionResult> ProcesarCompraBajoLockAsync(SqlConnection connection, string uuid, int moduleId, bool forceSdk)
        {
            dynamic? comprobante = await CompraCfdiImportService.ObtenerComprobanteAsync(connection, uuid);
            if (comprobante == null) return NotFound(new { success = false, message = "CFDI no encontrado." });

            // Casting the dynamic members to object makes the compiler pick the Convert overloads
            // statically rather than resolving them at run time.
            long idComprobante = Convert.ToInt64((object)comprobante.IdComprobante);
            long idDocumento = Convert.ToInt64((object)comprobante.IdDocumento);
            long cancelado = Convert.ToInt64((object)comprobante.Cancelado);
            string rfcReceptor = (Convert.ToString((object)comprobante.RfcReceptor) ?? "").ToUpperInvariant();
            string tipoComprobante = (Convert.ToString((object)comprobante.TipoComprobante) ?? "").ToUpperInvariant();
            string estatus = (Convert.ToString((object)comprobante.Estatus) ?? "").ToUpperInvariant();
            string rutaRelativa = Convert.ToString((object)comprobante.RutaXml) ?? "";
            object fechaOriginal = comprobante.Fecha;

            // A linked document id counts only if that document still exists. If the linked
            // document was deleted, the CFDI can be imported again.
            bool yaImportado = idDocumento > 0 && await CompraCfdiImportService.ExisteDocumentoAsync(connection, idDocumento);
            if (yaImportado)
                return Conflict(new { success = false, message = "El CFDI ya fue importado como el documento " + idDocumento.ToString() + "." });

            if (cancelado > 0)
                return Conflict(new { success = false, message = "El CFDI está cancelado." });

            // This also catches a purchase already registered under the same UUID even when this
            // comprobante row has no document link.
            if (await CompraCfdiImportService.ExisteCompraPorUuidAsync(connection, uuid))
                return Conflict(new { success = false, message = "Ya existe una compra registrada con este UUID." });

            string rfcEmpresa = await EnlaceComercialPro.DataExtractionLib.SatDescargasQueries.GetRfcEmisorAsync(connection);
            if (string.IsNullOrEmpty(rfcEmpresa))
                return BadRequest(new { success = false, message = "No se encontró el RFC del emisor en la configuración." });

            // Checks the receptor RFC against the company RFC, along with the comprobante type and
            // status. A non-null result carries the status and message to return.
            var rechazo = CompraCfdiImportService.ValidarEncabezado(rfcReceptor, tipoComprobante, estatus, rfcEmpresa);
            if (rechazo != null)
                return Rechazo(rechazo);

            var compra = new CompraCfdi
            {
                RfcEmisor = (Convert.ToString((object)comprobante.RfcEmisor) ?? "").ToUpperInvariant(),
                NombreEmisor = Convert.ToString((object)comprobante.NombreEmisor) ?? "",
                Serie = Convert.ToString((object)comprobante.Serie) ?? "",
                Folio = Convert.ToString((object)comprobante.Folio) ?? "",
                Fecha = fechaOriginal is DateTime fecha ? fecha : null,
                Total = Convert.ToDecimal((object)comprobante.Total),
                SubTotal = Convert.ToDecimal((object)comprobante.SubTotal),
                Descuento = Convert.ToDecimal((object)comprobante.Descuento),
            };

            var carpetaDescarga = await EnlaceComercialPro.DataExtractionLib.SatDescargasQueries.GetCarpetaDescargaAsync(connection);
            var rutaXml = EnlaceComercialPro.DataExtractionLib.SatDescargasQueries.EnsureRootedCfdiPath(carpetaDescarga, rutaRelativa, uuid);
            // The XML on disk is preferred as the source of lines. The stored partidas are used
            // only when the file path cannot be resolved.
            if (rutaXml != null)
            {
                XDocument xml;
                // Only XmlException becomes a 400 here. An I/O error while reading the file
                // reaches the outer catch and becomes a 500.
                try
                {
                    xml = XDocument.Load(rutaXml);
                }
                catch (XmlException ex)
                {
                    _logger.LogWarning(ex, "XML inválido para el CFDI {Uuid}.", uuid);
                    return BadRequest(new { success = false, message = "El XML del CFDI no es válido." });
                }

                rechazo = CompraCfdiImportService.CargarDesdeXml(xml, uuid, rfcEmpresa, compra);
                if (rechazo != null)
                    return Rechazo(rechazo);
            }
            else
            {
                var partidas = await CompraCfdiImportService.ObtenerPartidasAsync(connection, idComprobante);
                CompraCfdiImportService.CargarDesdePartidas(partidas, compra);
            }

            // Runs after lines are loaded from either source, so both paths must yield totals that
            // pass the same check.
            rechazo = CompraCfdiImportService.ValidarTotales(compra);
            if (rechazo != null)
            {
                // For a mismatch the computed base, VAT and declared total are logged so the
                // difference can be inspected.
                if (rechazo.EsDescuadre)
                    _logger.LogWarning("CFDI {Uuid} descuadrado: base {Base}, IVA {Iva}, total {Total}.", uuid, compra.BaseTotal, compra.IvaTotal, compra.Total);
                return Rechazo(rechazo);
            }

            var lineas = compra.Lineas;
            // The bridge subtotal is the computed BaseTotal, not the comprobante SubTotal.
            // Currency is always MXN, a blank serie is sent as SIN SERIE, and a blank issuer name
            // becomes Proveedor followed by the RFC.
            var payload = new
            {
                uuid,
                rfc = compra.RfcEmisor,
                nombre = string.IsNullOrWhiteSpace(compra.NombreEmisor) ? "Proveedor " + compra.RfcEmisor : compra.NombreEmisor,
                moduleId,
                forceSdk,
                serie = string.IsNullOrWhiteSpace(compra.Serie) ? "SIN SERIE" : compra.Serie,
                folio = compra.Folio,
                fecha = compra.Fecha?.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture),
                moneda = "MXN",
                subtotal = compra.BaseTotal,
                total = compra.Total,
                productos = lineas.Select(l => new
                {
                    clave = l.Clave,
                    descripcion = l.Descripcion,
                    cantidad = (double)l.Cantidad,
                    precio = (double)l.Precio,
                    tasaIva = (double)l.TasaIva,
                }).ToList(),
            };

            // Posts to a path relative to the client from the bridge factory, and the whole
            // response body is read before parsing.
            using var client = _bridgeFactory.Create();
            var content = new StringContent(JsonSerializer.Serialize(payload), Encoding.UTF8, "application/json");
            var response = await client.PostAsync("api/compras/cfdi", content);
            var respuesta = await response.Content.ReadAsStringAsync();

            bool exito = false;
            long documentId = 0;
            string codigo = "";
            // A body that is not JSON leaves exito false instead of throwing. success counts only
            // as the literal true, and documentId and code are read only when they have the
            // expected JSON types.
            try
            {
                using var doc = JsonDocument.Parse(respuesta);
                var root = doc.RootElement;
                exito = root.TryGetProperty("success", out var successEl) && successEl.ValueKind == JsonValueKind.True;
                if (root.TryGetProperty("documentId", out var documentIdEl) && documentIdEl.ValueKind == JsonValueKind.Number)
                    documentIdEl.TryGetInt64(out documentId);
                if (root.TryGetProperty("code", out var codeEl) && codeEl.ValueKind == JsonValueKind.String)
                    codigo = codeEl.GetString() ?? "";
            }
            catch (JsonException)
            {
                exito = false;
            }

            // The call is treated as failed unless it returned a 2xx status, success was true and
            // a positive document id came back. A 200 response without a document id still counts
            // as a failure.
            if (!response.IsSuccessStatusCode || !exito || documentId <= 0)
            {
                _logger.LogWarning("El bridge rechazó la compra del CFDI {Uuid} (HTTP {Status}): {Respuesta}", uuid, (int)response.StatusCode, respuesta);
                // Codes are matched by substring and DUPLICADO is tested first, so a code
                // containing both words gives 409. Any other failure becomes 502.
                if (codigo.Contains("DUPLICADO"))
                    return Conflict(new { success = false, message = "El documento de compra ya existe en el sistema comercial." });
                if (codigo.Contains("PROVEEDOR"))
                    return BadRequest(new { success = false, message = "El proveedor del CFDI no está dado de alta en el sistema comercial." });
                return StatusCode(502, new { success = false, message = "No se pudo crear el documento de compra en el sistema comercial." });
            }

            // The purchase document already exists in the commercial system at this point. A
            // failure to mark the CFDI, whether zero rows or an exception, is only logged and the
            // client still gets success.
            try
            {
                if (await CompraCfdiImportService.MarcarImportadoAsync(connection, uuid, documentId) == 0)
                    _logger.LogWarning("No se marcó como importado el CFDI {Uuid} (documento {DocumentId}).", uuid, documentId);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error marcando como importado el CFDI {Uuid} (documento {DocumentId}).", uuid, documentId);
            }

            // This success payload uses the key mensaje, while the error payloads use message. It
            // echoes the description and quantity of each line that was sent.
            return Ok(new
            {
                success = true,
                mensaje = "Compra creada correctamente.",
                documentId,
                conceptos = lineas.Select(l => new { descripcion = l.Descripcion, cantidad = l.Cantidad }).ToList(),
            });
        }
    }
}
