/*
 * Serves the sales module's customer screens under one route prefix. Each action opens its own
 * SqlConnection from the current company's connection string and hands queries to
 * SdkDatabaseHelper. Saves are checked locally and then forwarded as JSON to a bridge HTTP
 * service. RfcValidator is the shared gate for tax IDs: it normalises the value, derives the
 * person type and flags generic IDs, and those results drive saving, validation, bulk correction
 * and the cross-company search. Uploaded status PDFs are copied to a temp file, read with PdfPig
 * and mined with regexes plus two word-splitting helpers to build a prefill payload.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers;

/// <summary>
/// Every action needs an authenticated user. Most actions also carry the Interno policy and the
/// ModuloActivo and RequiresPermission filters. Blocking, unblocking and the person-type correction
/// also require one of the admin roles. Stacked Authorize attributes must all be satisfied.
/// </summary>
[Authorize]
[Route("api/EnlaceComercialPro")]
public class ClientesSdkController : Controller
{
    /// <summary>
    /// Supplies HttpClient instances for the bridge. A new client is requested for each save and
    /// posted to a relative path, so the factory has to give it a base address.
    /// </summary>
    private readonly BridgeHttpClientFactory _bridgeFactory;
    /// <summary>
    /// Per-request company context. It supplies the connection string for every local query and the
    /// active tenant name that BuscarPorRfc leaves out of its search.
    /// </summary>
    private readonly ICompanyContext _companyContext;
    /// <summary>
    /// Lists the company databases that BuscarPorRfc searches, with each entry's database name and
    /// display name.
    /// </summary>
    private readonly IEmpresaDiscoveryService _discovery;
    private readonly ILogger<ClientesSdkController> _logger;

    /// <summary>
    /// Read on every access instead of being stored, so each action uses the connection string the
    /// company context holds for the current request.
    /// </summary>
    private string _connectionString => _companyContext.ConnectionString;

    public ClientesSdkController(
        BridgeHttpClientFactory bridgeFactory,
        ICompanyContext companyContext,
        IEmpresaDiscoveryService discovery,
        ILogger<ClientesSdkController> logger)
    {
        _companyContext = companyContext;
        _bridgeFactory = bridgeFactory;
        _discovery = discovery;
        _logger = logger;
    }

    [Authorize(Policy = "Interno")]
    [ModuloActivo("MOD_CLIENTES_SDK", "MOD_CLIENTES")]
    [RequiresPermission("ClientesSDK", "Clientes")]
    [HttpGet("clientes-sdk")]
    public IActionResult ClientesSDK()
    {
        // Only sets the layout's title and active-page markers and returns the view; no data is
        // loaded in this action.
        ViewData["Title"] = "Clientes SDK";
        ViewData["ActivePage"] = "ClientesSDK";
        return View("~/Views/EnlaceComercialPro/ClientesSDK.cshtml");
    }

    [Authorize(Policy = "Interno")]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [RequiresPermission("ClientesSDK", "Clientes")]
    [ModuloActivo("MOD_CLIENTES_SDK", "MOD_CLIENTES")]
    [HttpPost("clientes-sdk/bloquear")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> BloquearCliente([FromBody] BloqueoClienteRequest req)
    {
        // Rejects a missing body and IDs of zero or less. A body without BusinessEntityID binds to
        // the int default 0 and is rejected here.
        if (req == null || req.BusinessEntityID <= 0)
            return BadRequest(new { success = false, message = "ID de cliente inválido." });
        // ID 1 is the general-public customer and is protected from this change.
        if (req.BusinessEntityID == 1)
            return BadRequest(new { success = false, message = "Cliente Público en General no puede bloquearse." });

        // One connection serves the column check, the update and the log insert, and it is
        // disposed when the method returns.
        using var connection = new SqlConnection(_connectionString);
        try
        {
            // Checks the schema first, so a database without the Bloqueado column gets a readable
            // 400 instead of an SQL error from the update.
            var cols = await SdkDatabaseHelper.GetClienteColumnsAsync(connection);
            if (!cols.Contains("Bloqueado"))
                return BadRequest(new { success = false, message = "SDK desactualizado: falta columna Cliente.Bloqueado." });

            // The helper returns the number of affected rows; 0 means no customer has that ID and
            // is answered with 404.
            int rowCount = await SdkDatabaseHelper.SetClienteBloqueadoAsync(connection, req.BusinessEntityID, 1);
            if (rowCount == 0) return NotFound(new { success = false, message = "Cliente no encontrado." });

            // The movement log is best effort. The block is already written, so a failed log
            // insert must not turn a successful change into an error response.
            try
            {
                // The actor falls back to the literal ClientesSDK when the user has no name, and
                // the reason falls back to Sin motivo when none was sent.
                await SdkDatabaseHelper.InsertLogMovimientoAsync(connection, User?.Identity?.Name ?? "ClientesSDK", $"Cliente #{req.BusinessEntityID} bloqueado. Motivo: {req.Motivo ?? "Sin motivo"}");
            }
            catch
            {
                // ignore log error
            }

            return Ok(new { success = true, message = "Cliente bloqueado correctamente." });
        }
        catch (Exception ex)
        {
            // Any other failure is logged with full details, but the client only receives a fixed
            // 500 message, so exception text never leaves the server.
            _logger.LogError(ex, "Error bloqueando cliente");
            return StatusCode(500, new { success = false, message = "Error al bloquear el cliente." });
        }
    }

    [Authorize(Policy = "Interno")]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [RequiresPermission("ClientesSDK", "Clientes")]
    [ModuloActivo("MOD_CLIENTES_SDK", "MOD_CLIENTES")]
    [HttpPost("clientes-sdk/desbloquear")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> DesbloquearCliente([FromBody] BloqueoClienteRequest req)
    {
        if (req == null || req.BusinessEntityID <= 0)
            return BadRequest(new { success = false, message = "ID de cliente inválido." });
        if (req.BusinessEntityID == 1)
            return BadRequest(new { success = false, message = "Cliente Público en General no puede bloquearse." });

        using var connection = new SqlConnection(_connectionString);
        try
        {
            var cols = await SdkDatabaseHelper.GetClienteColumnsAsync(connection);
            if (!cols.Contains("Bloqueado"))
                return BadRequest(new { success = false, message = "SDK desactualizado: falta columna Cliente.Bloqueado." });

            // Writes 2 into Bloqueado; BloquearCliente writes 1.
            int rowCount = await SdkDatabaseHelper.SetClienteBloqueadoAsync(connection, req.BusinessEntityID, 2);
            if (rowCount == 0) return NotFound(new { success = false, message = "Cliente no encontrado." });

            try
            {
                await SdkDatabaseHelper.InsertLogMovimientoAsync(connection, User?.Identity?.Name ?? "ClientesSDK", $"Cliente #{req.BusinessEntityID} DESBLOQUEADO. Motivo: {req.Motivo ?? "Sin motivo"}");
            }
            catch
            {
                // ignore log error
            }

            return Ok(new { success = true, message = "Cliente desbloqueado correctamente." });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error desbloqueando cliente");
            return StatusCode(500, new { success = false, message = "Error al desbloquear el cliente." });
        }
    }

    /// <summary>
    /// Pulls a short human-readable message out of a bridge error body so it can be shown to the
    /// user. It returns null when the body is not a JSON object, has no usable text or looks like
    /// technical detail, and the caller then substitutes its own generic message.
    /// </summary>
    private static string? MensajeNegocioBridge(string? content)
    {
        if (string.IsNullOrWhiteSpace(content)) return null;
        try
        {
            using var doc = JsonDocument.Parse(content);
            if (doc.RootElement.ValueKind != JsonValueKind.Object) return null;
            string? msg = null;
            // Keys are tried in the order msg, message, mensaje. A blank value does not end the
            // loop, so {"msg":"","message":"Falta CP"} yields Falta CP.
            foreach (var k in new[] { "msg", "message", "mensaje" })
            {
                if (doc.RootElement.TryGetProperty(k, out var texto) && texto.ValueKind == JsonValueKind.String)
                {
                    msg = texto.GetString();
                    if (!string.IsNullOrWhiteSpace(msg)) break;
                }
            }
            if (string.IsNullOrWhiteSpace(msg)) return null;
            msg = msg.Trim();
            // Removes a leading Error: prefix of six characters, matched case-insensitively, so
            // Error: RFC duplicado becomes RFC duplicado.
            if (msg.StartsWith("Error:", StringComparison.OrdinalIgnoreCase)) msg = msg.Substring(6).Trim();
            // A message that is empty after stripping, or longer than 500 characters, is not
            // treated as a business message.
            if (msg.Length == 0 || msg.Length > 500) return null;
            // These are fragments typical of exceptions, stack traces and database errors. If any
            // of them appears anywhere in the lower-cased text, the whole message is suppressed.
            var prohibidas = new[] { "exception", "stack trace", "catch block", "at ", "sqlexception", "mysql", "database", "relation", "fk_", "constraint", "microsoft.", "system." };
            var lower = msg.ToLowerInvariant();
            foreach (var p in prohibidas)
            {
                if (lower.Contains(p)) return null;
            }
            return msg;
        }
        catch
        {
            // Malformed JSON ends here and yields null, just like any other unusable body.
            return null;
        }
    }

    [Authorize(Policy = "Interno")]
    [RequiresPermission("ClientesSDK", "Clientes")]
    [ModuloActivo("MOD_CLIENTES_SDK", "MOD_CLIENTES")]
    [HttpGet("clientes-sdk/lista")]
    public async Task<IActionResult> GetClientesSDK()
    {
        try
        {
            using var connection = new SqlConnection(_connectionString);
            // Returns whatever GetClientesAsync yields for the argument 1000, serialised directly
            // as the response body.
            var lista = await SdkDatabaseHelper.GetClientesAsync(connection, 1000);
            return Ok(lista);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error en GetClientesSDK");
            return StatusCode(500, new { success = false, message = "Error al obtener los clientes." });
        }
    }

    [Authorize(Policy = "Interno")]
    [HttpGet("clientes-sdk/catalogos")]
    public async Task<IActionResult> GetCatalogosCliente()
    {
        try
        {
            using var connection = new SqlConnection(_connectionString);
            var cats = await SdkDatabaseHelper.GetCatalogosClienteAsync(connection);
            // Deconstructing the tuple into named locals gives the anonymous object its property
            // names usoCfdi, metodoPago, formaPago, regimenFiscal and tiposCliente.
            var (usoCfdi, metodoPago, formaPago, regimenFiscal, tiposCliente) = cats;
            return Ok(new { usoCfdi, metodoPago, formaPago, regimenFiscal, tiposCliente });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error loading catalogos cliente");
            return StatusCode(500, new { success = false, message = "Error loading catalogos." });
        }
    }

    [Authorize(Policy = "Interno")]
    [ModuloActivo("MOD_CLIENTES_SDK", "MOD_CLIENTES")]
    [HttpPost("clientes-sdk/guardar")]
    [ValidateAntiForgeryToken]
    [RequiresPermission("ClientesSDK", "Clientes")]
    public async Task<IActionResult> GuardarClienteSDK([FromBody] JsonElement data)
    {
        try
        {
            // Arrays, strings and null bodies are refused first, because TryGetProperty throws
            // when the element is not an object.
            if (data.ValueKind != JsonValueKind.Object)
                return BadRequest(new { success = false, message = "Datos del cliente requeridos." });

            // The tax ID comes from RFC, then rfc, then RFCContacto. Names are matched exactly,
            // and a value that is not a JSON string counts as absent.
            string? rfcRaw = null;
            if (data.TryGetProperty("RFC", out var rfcEl) && rfcEl.ValueKind == JsonValueKind.String)
            {
                rfcRaw = rfcEl.GetString();
            }
            else if (data.TryGetProperty("rfc", out var rfcEl2) && rfcEl2.ValueKind == JsonValueKind.String)
            {
                rfcRaw = rfcEl2.GetString();
            }
            else if (data.TryGetProperty("RFCContacto", out var rfcCont) && rfcCont.ValueKind == JsonValueKind.String)
            {
                rfcRaw = rfcCont.GetString();
            }

            if (string.IsNullOrWhiteSpace(rfcRaw))
                return BadRequest(new { success = false, message = "RFC es obligatorio." });

            // The validator's result supplies validity, the error message, the normalised RFC, the
            // person type and the generic flag, all of which are used below.
            var rfcValidation = RfcValidator.Validar(rfcRaw);
            if (!rfcValidation.EsValido)
                return BadRequest(new { success = false, message = $"RFC inválido. {rfcValidation.Mensaje}", rfcMensaje = rfcValidation.Mensaje });

            var tipoPersonaEsperado = rfcValidation.TipoPersona;
            // If the validator returns no normalised form, the raw input is trimmed, upper-cased
            // and stripped of spaces, so " abc010101 xy1" becomes ABC010101XY1.
            var rfcNormalizado = rfcValidation.Rfc ?? rfcRaw.Trim().ToUpperInvariant().Replace(" ", "");
            var esGenerico = rfcValidation.EsGenerico;

            // The postal code is read only from Direccion.CodigoPostal as a JSON string. A missing
            // object, a missing key or a numeric value leaves it empty, and the format check below
            // then fails.
            string codigoPostal = "";
            if (data.TryGetProperty("Direccion", out var dirEl) && dirEl.ValueKind == JsonValueKind.Object
                && dirEl.TryGetProperty("CodigoPostal", out var cpEl) && cpEl.ValueKind == JsonValueKind.String)
            {
                codigoPostal = cpEl.GetString() ?? "";
            }
            // Requires exactly five digits: 01000 passes, while 1000 and 010000 fail.
            if (!Regex.IsMatch(codigoPostal, @"^\d{5}$"))
                return BadRequest(new { success = false, message = "Código postal inválido: debe tener 5 dígitos." });

            // Reads BusinessEntityID, or else ID, as a JSON number. Absence, a string value, a
            // fractional number or a value outside long range all leave 0, and 0 means create.
            long newId = 0;
            if (data.TryGetProperty("BusinessEntityID", out var idEl) && idEl.ValueKind == JsonValueKind.Number)
            {
                idEl.TryGetInt64(out newId);
            }
            else if (data.TryGetProperty("ID", out var fallbackIdEl) && fallbackIdEl.ValueKind == JsonValueKind.Number)
            {
                fallbackIdEl.TryGetInt64(out newId);
            }

            // Negative IDs are a 400. ID 1, the general-public customer, is answered with 403
            // instead.
            if (newId < 0) return BadRequest(new { success = false, message = "ID de cliente inválido." });
            if (newId == 1)
                return StatusCode(403, new { success = false, message = "Cliente Público en General no puede ser modificado." });

            // An update requires the stored customer to exist, have Activo equal to 1 and have
            // EsSistema equal to 0. The dynamic fields go through Convert.ToInt32 before they are
            // compared.
            if (newId > 0)
            {
                using var checkConn = new SqlConnection(_connectionString);
                dynamic clienteActual = await SdkDatabaseHelper.GetClienteEstadoAsync(checkConn, newId);
                if (clienteActual == null || Convert.ToInt32(clienteActual.Activo) != 1)
                    return BadRequest(new { success = false, message = "Cliente no encontrado o inactivo." });
                if (Convert.ToInt32(clienteActual.EsSistema) != 0)
                    return StatusCode(403, new { success = false, message = "Este cliente no puede ser modificado." });
            }

            // recursoLock is set only after the lock is obtained, so the finally block releases
            // only a lock this request actually holds.
            string? recursoLock = null;
            SqlConnection? lockConn = null;
            try
            {
                // Only creates with a non-generic RFC take the lock and the duplicate check.
                // Generic RFCs and updates skip both, so any number of new customers can share a
                // generic RFC.
                if (newId == 0 && !esGenerico)
                {
                    // A dedicated connection is opened and kept for the lock, the duplicate lookup
                    // and the release in the finally block.
                    lockConn = new SqlConnection(_connectionString);
                    await lockConn.OpenAsync();
                    // The resource name is cliente-rfc: followed by the normalised RFC, so
                    // concurrent creates for the same RFC contend for the same lock. A negative
                    // result is answered with 409.
                    int lockResult = await ClientesSdkDatos.CandadoAltaAsync(lockConn, "cliente-rfc:" + rfcNormalizado);
                    if (lockResult < 0)
                        return Conflict(new { success = false, message = "Ya existe un cliente con este RFC." });
                    recursoLock = "cliente-rfc:" + rfcNormalizado;

                    // The lookup runs only once the lock is held, so two requests for the same RFC
                    // cannot both pass it at the same time.
                    dynamic clienteExistente = await SdkDatabaseHelper.BuscarClienteDuplicadoPorRfcAsync(lockConn, rfcNormalizado);
                    if (clienteExistente != null)
                    {
                        // The 409 carries duplicado, the existing customer's ID and a message that
                        // quotes the RFC, the stored name and the ID.
                        return Conflict(new
                        {
                            success = false,
                            duplicado = true,
                            businessEntityId = Convert.ToInt64(clienteExistente.Id),
                            message = string.Format("El RFC {0} ya está registrado para {1} (ID {2}).", rfcNormalizado, clienteExistente.RazonSocial, Convert.ToInt64(clienteExistente.Id))
                        });
                    }
                }

                // Proxy to Bridge for saving Cliente
                using var doc = JsonDocument.Parse(data.GetRawText());
                // Rebuilds the payload as a dictionary. Each value is deserialised to object,
                // which gives JsonElement values that serialise back unchanged. Any TipoPersona
                // sent by the client is dropped, whatever its casing.
                var forwarded = new Dictionary<string, object?>();
                foreach (var prop in doc.RootElement.EnumerateObject())
                {
                    if (string.Equals(prop.Name, "TipoPersona", StringComparison.OrdinalIgnoreCase))
                        continue;
                    forwarded[prop.Name] = JsonSerializer.Deserialize<object?>(prop.Value.GetRawText());
                }

                // The person type is taken from the RFC, never from the client. When the validator
                // gives none, no TipoPersona is forwarded at all.
                if (!string.IsNullOrEmpty(tipoPersonaEsperado))
                {
                    forwarded["TipoPersona"] = tipoPersonaEsperado;
                }

                // Overwrites the client's RFC and ID with the checked values. An ID that arrived
                // under the key ID is therefore also sent as BusinessEntityID, with 0 for a new
                // customer.
                forwarded["RFC"] = rfcNormalizado;
                forwarded["BusinessEntityID"] = newId;

                // Generic RFCs always get the fixed RegimenFiscal 616 and UsoCFDI S01, replacing
                // whatever the client sent.
                if (esGenerico)
                {
                    forwarded["RegimenFiscal"] = "616";
                    forwarded["UsoCFDI"] = "S01";
                }

                var json = JsonSerializer.Serialize(forwarded);

                // Each save uses a fresh client from the factory, and the rebuilt JSON is posted
                // as UTF-8 application/json.
                var http = _bridgeFactory.Create();
                var response = await http.PostAsync(
                    "/Administracion/Clientes/GuardarCliente",
                    new StringContent(json, Encoding.UTF8, "application/json"));

                var content = await response.Content.ReadAsStringAsync();

                if (response.IsSuccessStatusCode)
                {
                    // On success the bridge body is returned verbatim as application/json, so the
                    // caller receives the bridge's own response shape.
                    return Content(content, "application/json");
                }

                // Logs the status, the ID and at most the first 500 characters of the failing
                // body.
                _logger.LogWarning(
                    "Bridge GuardarCliente falló: status={Status}, id={Id}, body={Body}",
                    (int)response.StatusCode, newId, content?.Length > 500 ? content[..500] : content);

                // Every non-success status from the bridge becomes a 400, carrying either the
                // filtered bridge message or a generic one.
                var mensajeNegocio = MensajeNegocioBridge(content);
                return BadRequest(new { success = false, message = mensajeNegocio ?? "No se pudo guardar el cliente." });
            }
            finally
            {
                // The release runs on every exit path, including the early 409 returns. A failed
                // release is only logged, so it cannot replace the response already chosen.
                if (recursoLock != null && lockConn != null)
                {
                    try
                    {
                        await ClientesSdkDatos.LiberarCandadoAsync(lockConn, recursoLock);
                    }
                    catch (Exception ex)
                    {
                        _logger.LogWarning(ex, "Error liberando lock {Recurso}", recursoLock);
                    }
                }
                // The lock connection is disposed after the release, or right away when no lock
                // was taken.
                lockConn?.Dispose();
            }
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error guardando Cliente vía Bridge");
            return StatusCode(500, new { success = false, message = "Error al guardar el cliente." });
        }
    }

    /// <summary>
    /// Body for block and unblock. Motivo is used only in the movement log text.
    /// </summary>
    public class BloqueoClienteRequest
    {
        public int BusinessEntityID { get; set; }
        public string? Motivo { get; set; }
    }

    [Authorize(Policy = "Interno")]
    [ModuloActivo("MOD_CLIENTES_SDK", "MOD_CLIENTES")]
    [HttpPost("clientes-sdk/validar-rfc")]
    [ValidateAntiForgeryToken]
    public IActionResult ValidarRfc([FromBody] ValidarRfcRequest req)
    {
        var resultado = RfcValidator.Validar(req?.Rfc);
        return Ok(new
        {
            success = resultado.EsValido,
            esValido = resultado.EsValido,
            esGenerico = resultado.EsGenerico,
            tipoPersona = resultado.TipoPersona,
            rfc = resultado.Rfc,
            mensaje = resultado.Mensaje
        });
    }

    public class ValidarRfcRequest
    {
        public string? Rfc { get; set; }
    }

    [Authorize(Policy = "Interno")]
    [HttpPost("clientes-sdk/procesar-csf")]
    [ValidateAntiForgeryToken]
    [RequestSizeLimit(10 * 1024 * 1024)]
    [RequestFormLimits(MultipartBodyLengthLimit = 10 * 1024 * 1024)]
    public async Task<IActionResult> ProcesarCSF(IFormFile file)
    {
        // A missing or zero-length upload is refused before anything is read. The size is bounded
        // both by the request limits and by the explicit check below.
        if (file == null || file.Length == 0)
            return BadRequest(new { success = false, message = "No se proporcionó ningún archivo." });

        if (file.Length > 10 * 1024 * 1024)
            return BadRequest(new { success = false, message = "El archivo es demasiado grande." });

        try
        {
            // Validar Magic Bytes %PDF-
            var buffer = new byte[5];
            // Only the first five bytes are read, from a stream disposed before the copy reopens
            // the upload. Fewer than five bytes, or any byte that differs from the header, gives a
            // 400.
            using (var stream = file.OpenReadStream())
            {
                int read = await stream.ReadAsync(buffer, 0, 5);
                if (read < 5 || buffer[0] != 0x25 || buffer[1] != 0x50 || buffer[2] != 0x44 || buffer[3] != 0x46 || buffer[4] != 0x2D)
                {
                    return BadRequest(new { success = false, message = "El archivo no es un PDF válido de SAT (magic bytes incorrectos)." });
                }
            }
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "Error validando magic bytes del PDF de CSF");
            return BadRequest(new { success = false, message = "No se pudo leer el archivo PDF." });
        }

        // Generar ruta temporal
        string tempPath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() + ".pdf");

        // Everything from here on runs under one try whose finally deletes the temp file, so early
        // returns and exceptions do not leave it behind.
        try
        {
            // Guardar archivo en temporal
            using (var fileStream = new FileStream(tempPath, FileMode.Create))
            {
                // The copy must finish and the stream must close before PdfPig opens the file by
                // path.
                await file.CopyToAsync(fileStream);
            }

            string rfc = "";
            string nombre = "";
            string codigoPostal = "";
            string regimen = "";
            string calle = "";
            string numExt = "";
            string numInt = "";
            string colonia = "";
            string ciudad = "";
            string estado = "";
            var regsDetectados = new List<string>();
            string estatusPadron = "";
            DateTime? fechaInicio = null;

            // Extracción directa del PDF con PdfPig
            using (var pdf = UglyToad.PdfPig.PdfDocument.Open(tempPath))
            {
                var sb = new StringBuilder();
                // Collects every word of the PDF, upper-cased and with trailing punctuation
                // trimmed, as the dictionary SepararConDiccionario uses to split joined text.
                var wordSet = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

                // Page text is joined with one space per page. Words that fail the \w+ test, such
                // as ones with hyphens or slashes, stay out of the dictionary.
                foreach (var pg in pdf.GetPages())
                {
                    sb.Append(pg.Text);
                    sb.Append(' ');

                    // A word-extraction error on one page is ignored, so that page still
                    // contributes its plain text.
                    try
                    {
                        foreach (var w in pg.GetWords())
                        {
                            var wText = (w.Text ?? "").Trim();
                            wText = wText.TrimEnd('.', ',', ':', ';', ')', '(');
                            if (wText.Length >= 1 && Regex.IsMatch(wText, @"^\w+$"))
                            {
                                wordSet.Add(wText.ToUpperInvariant());
                            }
                        }
                    }
                    catch { }

                    // These connector and company-suffix tokens are always in the dictionary, even
                    // when the PDF's own words lack them; the set ignores repeats across pages.
                    string[] baseTokens = new[] { "SA", "CV", "SAPI", "RL", "SC", "DE", "Y", "LA", "LOS", "DEL", "LAS" };
                    foreach (var tok in baseTokens) wordSet.Add(tok);
                }

                string textoCompletoCsf = sb.ToString();

                // Fewer than 15 letters across all pages is treated as unreadable text. The temp
                // file is removed and the request is answered with 422 and code inefectivo.
                int alfaCount = textoCompletoCsf.Count(c => char.IsLetter(c));
                if (alfaCount < 15)
                {
                    try
                    {
                        if (System.IO.File.Exists(tempPath))
                            System.IO.File.Delete(tempPath);
                    }
                    catch { }
                    return StatusCode(422, new { success = false, code = "inefectivo", message = "El PDF contiene caracteres, pero no se identifican como letras legibles." });
                }
                // Every run of whitespace becomes a single space, so the label patterns below work
                // across line and page breaks.
                string textCollapsed = Regex.Replace(textoCompletoCsf, @"\s+", " ");

                // RFC
                var rM = Regex.Match(textCollapsed, @"(?:RFC|R\.F\.C\.)\s?:?\s*([A-Za-z0-9&]+)", RegexOptions.IgnoreCase);
                // The RFC is the first run of letters, digits and & after the first RFC or R.F.C.
                // label, upper-cased. With no label it stays empty.
                if (rM.Success) rfc = rM.Groups[1].Value.ToUpper();

                // Razón Social / Nombre
                var nM = Regex.Match(textCollapsed, @"(?:Denominación/Razón Social|Razón Social|Nombre de la Persona|Nombre Comercial|Razón Comercial|Nombre)\s*:?\s*(.+?)(?=\s+(?:\(\d\)|RFC|CURP|Fecha|Estatus|Código Postal|Nombre de la Vialidad|$))", RegexOptions.IgnoreCase);
                // The name is the text after the first matching label, up to the next known label
                // or the end of the text. A single token longer than 8 characters is split with
                // the PDF dictionary: EMPRESAEJEMPLO becomes EMPRESA EJEMPLO when EMPRESA appears
                // elsewhere in the document.
                if (nM.Success)
                {
                    nombre = nM.Groups[1].Value.Trim();
                    nombre = Regex.Replace(nombre, @"\s+", " ").Trim();
                    if (!nombre.Contains(" ") && nombre.Length > 8)
                        nombre = SepararConDiccionario(nombre, wordSet);
                }

                // Persona física: Nombre(s) + apellidos
                if (string.IsNullOrWhiteSpace(nombre))
                {
                    // Fallback for individuals when no name was found. Nombre(s), Primer Apellido
                    // and Segundo Apellido are read separately and joined, and nothing is built
                    // unless a given name was found.
                    var nomM = Regex.Match(textCollapsed, @"Nombre\s*\(s\)\s*:?\s*(.+?)(?=\s+(?:Primer\s+Apellido|$))", RegexOptions.IgnoreCase);
                    var ap1M = Regex.Match(textCollapsed, @"Primer\s+Apellido\s*:?\s*(.+?)(?=\s+(?:Segundo\s+Apellido|$))", RegexOptions.IgnoreCase);
                    var ap2M = Regex.Match(textCollapsed, @"Segundo\s+Apellido\s*:?\s*(.+?)(?=\s+(?:Fecha|Estatus|Nombre\s+Comercial|$))", RegexOptions.IgnoreCase);
                    string nombres = nomM.Success ? nomM.Groups[1].Value.Trim() : "";
                    string apellido1 = ap1M.Success ? ap1M.Groups[1].Value.Trim() : "";
                    string apellido2 = ap2M.Success ? ap2M.Groups[1].Value.Trim() : "";
                    // A given-names block without spaces is split with the built-in name
                    // vocabulary, so JOSEMARIA becomes JOSE MARIA.
                    if (!string.IsNullOrWhiteSpace(nombres) && !nombres.Contains(" "))
                        nombres = InsertSpacesInUppercaseName(nombres);
                    if (!string.IsNullOrWhiteSpace(nombres))
                    {
                        nombre = $"{nombres} {apellido1} {apellido2}".Trim();
                        nombre = Regex.Replace(nombre, @"\s+", " ");
                    }
                }

                // Código Postal
                var cpM = Regex.Match(textCollapsed, @"(?:Código Postal)\s*:?\s*(\d{5})\b", RegexOptions.IgnoreCase);
                // Takes the first five digits standing right after a Código Postal label. The
                // section-based pass further down fills the code only when this one finds nothing.
                if (cpM.Success) codigoPostal = cpM.Groups[1].Value;

                // RFC length decides the person type for the regime fallback: 13 characters for an
                // individual, 12 for a company, and anything else for neither.
                var rfcUpper = (rfc ?? "").Trim().ToUpperInvariant();
                bool rfcEsFisica = rfcUpper.Length == 13;
                bool rfcEsMoral = rfcUpper.Length == 12;

                // Régimen fiscal
                regsDetectados.Clear();
                // Adds a regime code only once, and only when its pattern occurs anywhere in the
                // collapsed text.
                void AddReg(string pat, string code)
                {
                    if (regsDetectados.Contains(code)) return;
                    if (Regex.IsMatch(textCollapsed, pat, RegexOptions.IgnoreCase))
                        regsDetectados.Add(code);
                }
                // Each pattern maps to one code. All of them run, so a PDF can yield several
                // codes, and all of them are returned as regimenesDetectados.
                AddReg(@"TRANSPORTES\s+AÉREOS|FUERZA\s+AÉREA|SEGUNDOS\s+MILITARES", "sARVG");
                AddReg(@"TRANSPORTES\s+TERRESTRES|COMERCIO\s+EXTERIOR", "sTEAM");
                AddReg(@"GUARDIA\s+DE\s+SEGURIDAD\s+PRIVADA|DIRECTOR\s+RESPONSABLE\s+DE\s+OBRA", "sVPV");
                AddReg(@"ADMINISTRACIÓN\s+DE\s+IMPORTACIÓN|IMPORTACIÓN\s+DE\s+VEHÍCULOS|CAMIONES\s+CIVILES", "sPIT");
                AddReg(@"VENTA\s+AL\s+PÚBLICO\s+EN\s+GENERAL\s+DE\s+COMBUSTIBLES|ESTACIÓN\s+DE\s+SERVICIO", "sVP");
                AddReg(@"CARGA\s+PELIGROSA|MATPEL|MATERIAL\s+PELIGROSO|DERIVADOS\s+DEL\s+PETRÓLEO", "sSTEAM");
                AddReg(@"NOTARÍA\s+PÚBLICA|NOTARIO\s+PÚBLICO", "sFDP");
                AddReg(@"VENTA\s+DE\s+PARTES\s+Y\s+CUADROS|VENTA\s+DE\s+VEHÍCULOS|EMPRESA\s+ARMADORA", "sVE");

                if (regsDetectados.Count > 0)
                {
                    // When several codes match, the first one in this fixed preference list wins,
                    // not the first one detected. For example, detections sTEAM and sFDP yield
                    // sFDP.
                    var pref = new[] { "sARVG", "sSTEAM", "sVPV", "sFDP", "sTEAM", "sVP", "sVE", "sPIT" };
                    regimen = Array.Find(pref, p => regsDetectados.Contains(p)) ?? regsDetectados[0];
                    if (regsDetectados.Count > 1)
                        Console.WriteLine($"[CSF] Varios regímenes detectados: {string.Join(", ", regsDetectados)}; se usa {regimen}.");
                }
                if (string.IsNullOrEmpty(regimen))
                {
                    // Second source: the first s followed by 3 to 6 letters that comes after a
                    // number, so "12 - sABCD" yields sABCD.
                    var fb = Regex.Match(textCollapsed, @"\d+\s*[-.]?\s*(s[A-Za-z]{3,6})", RegexOptions.IgnoreCase);
                    if (fb.Success) regimen = fb.Groups[1].Value;
                }
                if (string.IsNullOrEmpty(regimen))
                {
                    // Third source: keyword phrases checked in this order, where the first hit
                    // decides.
                    if (Regex.IsMatch(textCollapsed, @"TRANSPORTE\s+ESPECIALIZADO|TRANSPORTE\s+Y\s+DESTRUCCIÓN", RegexOptions.IgnoreCase)) regimen = "sARVG";
                    else if (Regex.IsMatch(textCollapsed, @"EXPORTADOR\s+AUTORIZADO|IMPORTADOR\s+DE\s+TEXTILES", RegexOptions.IgnoreCase)) regimen = "sTEAM";
                    else if (Regex.IsMatch(textCollapsed, @"AGENCIA\s+ADUANAL", RegexOptions.IgnoreCase)) regimen = "sVPV";
                    else if (Regex.IsMatch(textCollapsed, @"ALMACENAMIENTO|FLI[-]?\s*\d+[-]?\s*\d+", RegexOptions.IgnoreCase)) regimen = "sFDP";
                }
                if (string.IsNullOrEmpty(regimen))
                {
                    // Last resort: a default chosen by RFC length, so an RFC of 12 or 13
                    // characters always ends with some regime, while other lengths can leave it
                    // empty.
                    if (rfcEsFisica) regimen = "sARVG";
                    else if (rfcEsMoral) regimen = "sVPV";
                }

                // Domicilio y datos del padrón, por secciones entre etiquetas
                var etiquetas = new Dictionary<string, string>
                {
                    ["CodigoPostal"] = @"C[óo]digo\s+Postal\s*:",
                    ["Calle"] = @"Nombre\s+de\s+(?:la\s+)?Vialidad\s*:",
                    ["TipoVialidad"] = @"Tipo\s+de\s+Vialidad\s*:",
                    ["NumExt"] = @"N[úu]mero\s+Exterior\s*:",
                    ["NumInt"] = @"N[úu]mero\s+Interior\s*:",
                    ["Colonia"] = @"Nombre\s+de\s+la\s+Colonia\s*:",
                    ["Ciudad"] = @"Nombre\s+de\s+la\s+Localidad\s*:",
                    ["Municipio"] = @"Nombre\s+del\s+Municipio\s+o\s+Demarcaci[óo]n\s+Territorial\s*:",
                    ["Estado"] = @"Nombre\s+de\s+la\s+Entidad\s+Federativa\s*:",
                    ["EntreCalle"] = @"Entre\s+Calle\s*:",
                    ["YCalle"] = @"\bY\s+Calle\s*:",
                    ["Correo"] = @"Correo\s+Electr[óo]nico\s*:",
                    ["Telefono"] = @"Tel\.\s*Fijo\s+Lada\s*:",
                    ["Estatus"] = @"Estatus\s+en\s+el\s+padr[óo]n\s*:",
                    ["FechaInicio"] = @"Fecha\s+(?:de\s+)?inicio\s+de\s+operaciones\s*:",
                    ["FechaUltimoCambio"] = @"Fecha\s+de\s+[úu]ltimo\s+cambio\s+de\s+estado\s*:"
                };

                // Each label match records where it starts and ends. After sorting, a label's
                // value is the text between its end and the start of the next label, so "Código
                // Postal: 01000 Tipo de Vialidad: CALLE" gives CodigoPostal = 01000.
                var marcas = new List<(string Campo, int Inicio, int Fin)>();
                foreach (var et in etiquetas)
                {
                    foreach (Match mm in Regex.Matches(textCollapsed, et.Value, RegexOptions.IgnoreCase))
                    {
                        marcas.Add((et.Key, mm.Index, mm.Index + mm.Length));
                    }
                }
                // Sorting by position is what lets neighbouring labels bound each value;
                // dictionary order carries no position.
                marcas = marcas.OrderBy(h => h.Inicio).ToList();

                var secciones = new Dictionary<string, string>();
                for (int i = 0; i < marcas.Count; i++)
                {
                    int desde = marcas[i].Fin;
                    // The last label's value runs to the end of the text. Adjacent or overlapping
                    // matches give empty spans, which are skipped.
                    int hasta = i + 1 < marcas.Count ? marcas[i + 1].Inicio : textCollapsed.Length;
                    if (hasta > desde)
                    {
                        string valor = textCollapsed.Substring(desde, hasta - desde).Trim();
                        // Strips the colons and spaces left at the start of the value and
                        // collapses inner whitespace.
                        valor = Regex.Replace(valor, @"^[:\s]+", "").Trim();
                        valor = Regex.Replace(valor, @"\s+", " ");
                        // When a label appears more than once, its first occurrence wins.
                        if (!secciones.ContainsKey(marcas[i].Campo))
                            secciones[marcas[i].Campo] = valor;
                    }
                }

                calle = secciones.GetValueOrDefault("Calle", "");
                numExt = secciones.GetValueOrDefault("NumExt", "");
                numInt = secciones.GetValueOrDefault("NumInt", "");
                colonia = secciones.GetValueOrDefault("Colonia", "");
                ciudad = secciones.GetValueOrDefault("Ciudad", "");
                // The locality comes first; when that section is missing or blank, the
                // municipality is used as the city.
                if (string.IsNullOrWhiteSpace(ciudad))
                    ciudad = secciones.GetValueOrDefault("Municipio", "");
                estado = secciones.GetValueOrDefault("Estado", "");

                if (string.IsNullOrWhiteSpace(codigoPostal))
                {
                    // Used only when the earlier label regex found no code. It takes the first
                    // standalone five-digit number in the postal-code section.
                    var cpSec = Regex.Match(secciones.GetValueOrDefault("CodigoPostal", ""), @"\b\d{5}\b");
                    if (cpSec.Success) codigoPostal = cpSec.Value;
                }

                // Joined street and neighbourhood names longer than 8 characters try the PDF
                // dictionary first, and fall back to the name vocabulary when that produced no
                // space.
                if (!string.IsNullOrWhiteSpace(colonia) && !colonia.Contains(" ") && colonia.Length > 8)
                {
                    string s = SepararConDiccionario(colonia, wordSet);
                    colonia = s.Contains(" ") ? s : InsertSpacesInUppercaseName(colonia);
                }
                if (!string.IsNullOrWhiteSpace(calle) && !calle.Contains(" ") && calle.Length > 8)
                {
                    string s = SepararConDiccionario(calle, wordSet);
                    calle = s.Contains(" ") ? s : InsertSpacesInUppercaseName(calle);
                }

                // Only the four known status words are kept, upper-cased; any other text leaves
                // the status empty.
                var estM = Regex.Match(secciones.GetValueOrDefault("Estatus", ""), @"(?i)\b(ACTIVO|SUSPENDIDO|CANCELADO|REACTIVADO)\b");
                if (estM.Success) estatusPadron = estM.Groups[1].Value.ToUpperInvariant();

                // Expects day, de, Spanish month name, de, four-digit year. Anything else gives
                // null.
                fechaInicio = ParseFechaEspanol(secciones.GetValueOrDefault("FechaInicio", ""));
            }

            // Limpiar temporal
            if (System.IO.File.Exists(tempPath))
            {
                // Deletes the file once PdfPig has closed it. The finally block checks again, so a
                // file that is already gone causes no error.
                System.IO.File.Delete(tempPath);
            }

            var rfcFinal = (rfc ?? "").Trim().ToUpperInvariant();
            // The response's person type comes from RFC length alone: 13 gives Persona Física, 12
            // gives Persona Moral and anything else gives Desconocido, for example when no RFC
            // label was found.
            var tipoPersona = rfcFinal.Length == 13 ? "Persona Física" : rfcFinal.Length == 12 ? "Persona Moral" : "Desconocido";

            // activo is true when the status is ACTIVO or could not be read; SUSPENDIDO, CANCELADO
            // and REACTIVADO give false. The start date is sent as yyyy-MM-dd or as null.
            return Ok(new
            {
                success = true,
                rfc = rfcFinal,
                nombre,
                cp = codigoPostal,
                regimen,
                regimenesDetectados = regsDetectados,
                tipoPersona,
                calle,
                numExt,
                numInt,
                colonia,
                ciudad,
                estado,
                estatusPadron,
                fechaInicioOperaciones = fechaInicio.HasValue ? fechaInicio.Value.ToString("yyyy-MM-dd") : null,
                activo = string.IsNullOrEmpty(estatusPadron) || estatusPadron == "ACTIVO"
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error procesando CSF PDF");
            return StatusCode(500, new { success = false, message = "Error procesando la constancia fiscal." });
        }
        finally
        {
            // A deletion failure here is only logged and never changes the response already
            // chosen.
            try
            {
                if (System.IO.File.Exists(tempPath))
                {
                    System.IO.File.Delete(tempPath);
                }
            }
            catch (Exception delEx)
            {
                _logger.LogWarning(delEx, "Error borrando archivo temporal CSF");
            }
        }
    }

    /// <summary>
    /// Turns the first day-de-month-de-year phrase in the text into a date. The month is matched
    /// case-insensitively against the twelve full Spanish names, so an abbreviated month gives
    /// null.
    /// </summary>
    private static DateTime? ParseFechaEspanol(string raw)
    {
        if (string.IsNullOrWhiteSpace(raw)) return null;

        var m = Regex.Match(raw, @"(\d{1,2})\s+de\s+([A-Za-zÁÉÍÓÚáéíóú]+)\s+de\s+(\d{4})", RegexOptions.IgnoreCase);
        if (!m.Success) return null;

        var meses = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase)
        {
            ["ENERO"] = 1,
            ["FEBRERO"] = 2,
            ["MARZO"] = 3,
            ["ABRIL"] = 4,
            ["MAYO"] = 5,
            ["JUNIO"] = 6,
            ["JULIO"] = 7,
            ["AGOSTO"] = 8,
            ["SEPTIEMBRE"] = 9,
            ["OCTUBRE"] = 10,
            ["NOVIEMBRE"] = 11,
            ["DICIEMBRE"] = 12
        };
        if (!meses.TryGetValue(m.Groups[2].Value, out int mes)) return null;

        try
        {
            // Parts that form no real date, such as day 31 in a 30-day month or day 0, make the
            // constructor throw, and the catch turns that into null.
            return new DateTime(int.Parse(m.Groups[3].Value), mes, int.Parse(m.Groups[1].Value));
        }
        catch
        {
            return null;
        }
    }

    // Separador determinístico con diccionario para textos pegados por desborde de columna
    private static string SepararConDiccionario(string pegado, HashSet<string> diccionario)
    {
        if (string.IsNullOrWhiteSpace(pegado)) return pegado;
        if (diccionario == null || diccionario.Count == 0) return pegado;

        // Text that already has spaces is split on them, and each piece is handled on its own.
        if (pegado.Contains(" "))
        {
            var partes = pegado.Split(' ');
            var sb = new StringBuilder();
            for (int i = 0; i < partes.Length; i++)
            {
                if (i > 0) sb.Append(' ');
                sb.Append(SepararConDiccionario(partes[i], diccionario));
            }
            return sb.ToString();
        }

        string txtUpper = pegado.Trim().ToUpperInvariant();
        // Single characters are returned untouched.
        if (txtUpper.Length < 2) return pegado;

        for (int corte = Math.Min(txtUpper.Length, 40); corte >= 1; corte--)
        {
            string p1 = txtUpper.Substring(0, corte);
            if (!diccionario.Contains(p1)) continue;

            string p2 = txtUpper.Substring(corte);
            // A match on the whole token ends the recursion and returns it upper-cased.
            if (p2.Length == 0) return p1;

            string p2Sep = SepararConDiccionario(p2, diccionario);
            return p1 + " " + p2Sep;
        }
        return pegado;
    }

    // Extraer campo desde texto colapsado
    private static string ExtractCSFField(string text, string labelRegex)
    {
        if (string.IsNullOrWhiteSpace(text)) return "";
        string lookahead = @"(?=\s+(?:\d{1,2}|\(\s?\d?\s?\)|RFC:?|CURP:?|Nombre|\(Denominación|Fecha|Código|Nombre\s+de)|$";
        var regex = new Regex(labelRegex + @"\s*(.*?)" + lookahead + ")", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        var m = regex.Match(text);
        if (!m.Success) return "";
        return Regex.Replace(m.Groups[1].Value.Trim(), @"\s+", " ").Trim();
    }

    // Separar nombres pegados usando vocabulario de nombres y apellidos
    private static string InsertSpacesInUppercaseName(string input)
    {
        if (string.IsNullOrWhiteSpace(input) || input.Length < 4) return input;
        // Only prefixes found in this case-insensitive set are used as split points; any other
        // joined text is returned as given.
        var vocabularioCsf = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "JULIO", "DE", "DEL", "LA", "EL", "LOS", "LAS", "EN", "Y", "A", "CON", "SIN", "PARA", "POR",
            "ALVAREZ", "ABARCA", "ABREU", "ACEVEDO", "ACOSTA", "AGUILAR", "AGUIRRE", "AGUSTIN", "AGUSTINA", "AGUSTINO",
            "ALBA", "ALBARRAN", "ALFARO", "ALVARADO", "AMADOR", "AMAYA", "AMBROSIO", "ANAYA", "ANGEL", "ANGELES",
            "ARCE", "ARCOS", "ARELLANO", "ARENAS", "ARIAS", "ARIZPE", "ARMENDARIZ", "ARMENTA",
            "ARREDONDO", "ARRIAGA", "ARROYO", "ATANASIO", "AYALA", "AZUARA", "BADILLO", "BAEZA",
            "BALLESTEROS", "BANDA", "BANUELOS", "BARAJAS", "BARBA", "BARRERA", "BARRIENTOS", "BASURTO", "BAUTISTA",
            "BECERRA", "BEDOLLA", "BELTRAN", "BENAVIDES", "BENITEZ", "BERNAL", "BERMUDEZ", "BETANCOURT", "BLANCO", "BOCANEGRA",
            "BONILLA", "BRAVO", "BRICENO", "BRIONES", "BUENO", "BURGOS", "BUSTAMANTE", "CABRAL", "CADENA", "CALDERON",
            "CALDERA", "CALVO", "CAMACHO", "CAMARENA", "CAMPOS", "CARBAJAL", "CARDENAS", "CARLOS", "CARRANZA",
            "CARRASCO", "CARREON", "CASTANEDA", "CASTELLANOS", "CASTILLO", "CASTRO", "CAVAZOS", "CERDA", "CERVANTES",
            "CERVERA", "CEDILLO", "CISNEROS", "COLIN", "COLON", "CONTRERAS", "CORDERO", "CORDOVA", "CORONA",
            "CORREA", "CORTES", "COVARRUBIAS", "CRUZ", "CUELLAR", "CURIEL", "CHAVEZ",
            "DAVALOS", "DAVILA", "DELGADILLO", "DELGADO",
            "DIAZ", "DOMINGUEZ", "DUARTE", "DUENAS", "DURAN", "ECHEVERRIA", "ELIAS", "ELIZALDE", "ENRIQUEZ", "ESCALANTE",
            "ESCAMILLA", "ESCOBAR", "ESCUDERO", "ESPINOZA", "ESQUIVEL", "ESTRADA", "ESPINO", "FABIAN", "FARIAS",
            "FEDERICO", "FELICIANO", "FELIX", "FERNANDEZ", "FIERRO", "FIGUEROA", "FLORES", "FRAUSTO", "FRIAS",
            "FUENTES", "GALINDO", "GALVAN", "GALVEZ", "GAMBOA", "GAONA", "GARCIA", "GARIBAY", "GARZA",
            "GARZON", "GASTELUM", "GAYTAN", "GODINEZ", "GOMEZ", "GONZALEZ", "GONZALO",
            "GRACIA", "GRANADOS", "GREGORIO", "GUADARRAMA", "GUERRA", "GUERRERO", "GUTIERREZ", "GIL", "HARO", "HERMOSILLO", "HERNANDEZ",
            "HERRERA", "HILARIO", "HUERTA", "HUGO", "IBANEZ", "IBARRA",
            "INFANTE", "INIGUEZ", "IRIARTE", "IRIGOYEN", "ISIDRO", "ISLAS", "IZQUIERDO", "JAIME",
            "JIMENEZ", "JORDAN", "JOSE", "JUAREZ", "JUSTO",
            "LAGOS", "LAGUNA", "LANDEROS", "LARA", "LAZO", "LEAL", "LIMA", "LIRA",
            "LOERA", "LOPEZ", "LOZANO", "LUCERO", "LUGO", "LUNA", "MACIAS", "MADRID", "MAGANA", "MALDONADO", "MANDUJANO",
            "MARIA", "MARROQUIN", "MARTINEZ", "MATA", "MATAMOROS", "MATEO", "MATEOS",
            "MAYA", "MAYORAL", "MEDINA", "MELENDEZ", "MENCHACA", "MENDEZ", "MENDOZA", "MERINO", "MIGUEL", "MIRANDA",
            "MIRELES", "MOLINA", "MONCADA", "MONTANO", "MONTEJANO", "MONTENEGRO", "MONTES", "MORA",
            "MORALES", "MORENO", "MOYA", "MUNGUIA", "MUNIZ", "MUNOZ", "MURO",
            "NAJERA", "NARANJO", "NAVA", "NAVARRO", "NEGRETE", "NIETO", "NOVOA", "NUNEZ", "NORIEGA",
            "OCHOA", "OLIVARES", "OLIVAS", "OLIVEIRA", "OLVERA", "OROZCO",
            "ORTIZ", "OSORIO", "OSUNA", "PADILLA", "PAEZ", "PALACIO", "PALENCIA", "PALMA", "PANIAGUA", "PARRA",
            "PASTOR", "PATINO", "PEREZ", "PINA", "PINEDA", "PIZARRO", "POLO", "PORTILLO",
            "POSADA", "PRIETO", "PUEBLA", "PULIDO", "QUIJANO", "QUINONES", "QUINTANILLA", "QUIROZ", "RAMIREZ", "RAMOS", "RANGEL",
            "RAZO", "REBOLLEDO", "RENTERIA",
            "RESTREPO", "RESENDIZ", "REYES", "REYNA", "RICARDO", "RICO",
            "RIVAS", "RIVERA", "RIVERO", "ROBLES", "ROCIO", "RODRIGUEZ",
            "ROJAS", "ROMERO", "ROSAS", "ROMAN", "ROMO", "ROQUE", "ROSALES", "RUIZ",
            "SAENZ", "SAEZ", "SALAS", "SALAZAR", "SALDANA", "SANCHEZ", "SANTIBANEZ", "SANTIAGO",
            "SANTOS", "SAUCEDA", "SERRANO", "SERVIN", "SEVILLA", "SIERRA", "SILVA", "SOLANO", "SOLORZANO",
            "SOSA", "SOTO", "SUAREZ", "TELLEZ", "TIJERINA", "TORO", "TORRES",
            "TOVAR", "TREJO", "TREVINO", "TAMAYO", "TAMEZ", "URIBE",
            "URQUIZA", "URZUA", "VALENCIA", "VALENZUELA", "VALLE", "VALLES", "VALLEJO", "VARGAS",
            "VASQUEZ", "VAZQUEZ", "VEGA", "VELASCO", "VELAZQUEZ", "VELEZ", "VERA",
            "VERDUZCO", "VIERA", "VILLA", "VILLAGRANA", "VILLALOBOS", "VILLALPANDO", "VILLANUEVA", "VILLARREAL", "VIVAS",
            "YAÑEZ", "ZAPATA", "ZARAGOZA", "ZEPEDA",
            "ZUNIGA", "ARANDA"
        };

        // Tries the longest prefix first, starting at the smaller of length minus one and 12.
        // HERNANDEZLOPEZ matches HERNANDEZ at 9, and LOPEZ is then returned whole, because a word
        // cannot match itself as a prefix.
        for (int corte = Math.Min(input.Length - 1, 12); corte >= 2; corte--)
        {
            string p1 = input.Substring(0, corte);
            if (!vocabularioCsf.Contains(p1)) continue;

            string p2 = input.Substring(corte);
            if (p2.Length <= 1) return p1 + p2;
            return p1 + " " + InsertSpacesInUppercaseName(p2);
        }
        return input;
    }

    [Authorize(Policy = "Interno")]
    [ModuloActivo("MOD_CLIENTES_SDK", "MOD_CLIENTES")]
    [HttpPost("clientes-sdk/recalcular-tipo-persona")]
    [ValidateAntiForgeryToken]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    public async Task<IActionResult> RecalcularTipoPersona([FromQuery] bool dryRun = true)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);

            var clientes = await SdkDatabaseHelper.GetClientesParaRecalcularTipoPersonaAsync(db);
            var proveedores = await SdkDatabaseHelper.GetProveedoresParaRecalcularTipoPersonaAsync(db);

            var inconsistencias = new List<object>();
            var beIdsActualizados = new HashSet<long>();
            int clientesCorregidos = 0, proveedoresCorregidos = 0;
            SqlTransaction? tx = null;

            // The transaction starts only after both lists are loaded, so only the updates run
            // inside it.
            if (!dryRun)
            {
                await db.OpenAsync();
                tx = (SqlTransaction)await db.BeginTransactionAsync();
            }

            // Shared by both lists. An ID already corrected as a customer is skipped when it
            // appears again as a supplier, so each entity is reported and updated once.
            async Task ProcesarRows(IEnumerable<dynamic> rows, string origen)
            {
                foreach (var row in rows)
                {
                    long id = row.BusinessEntityID;
                    // Normalises by trimming, upper-casing and removing spaces and hyphens, so
                    // abc-010101-xy1 counts as 12 characters.
                    string rfc = ((string)row.RFC ?? "").Trim().ToUpperInvariant().Replace(" ", "").Replace("-", "");
                    // Rows whose RFC is not 12 or 13 characters, or that the validator marks as
                    // generic, are neither reported nor changed.
                    if ((rfc.Length != 12 && rfc.Length != 13) || RfcValidator.Validar(rfc).EsGenerico) continue;

                    // A null stored type counts as 1, so a 12-character RFC with a null type is
                    // not reported, while a 13-character one is.
                    int tipoActual = row.TipoPersona ?? 1;
                    // 13 characters map to 2 and 12 characters map to 1, matching the descripcion
                    // text below.
                    int tipoEsperado = rfc.Length == 13 ? 2 : 1;

                    if (tipoActual == tipoEsperado || beIdsActualizados.Contains(id)) continue;

                    inconsistencias.Add(new
                    {
                        businessEntityId = id,
                        nombre = (string)row.Nombre,
                        rfc,
                        tipoActual,
                        tipoCorrecto = tipoEsperado,
                        origen,
                        descripcion = tipoEsperado == 2 ? "RFC de 13 -> Persona Física (2)" : "RFC de 12 -> Persona Moral (1)"
                    });

                    // In dry-run mode the row is still counted, so the corrected counters then
                    // mean "would be corrected".
                    if (!dryRun)
                    {
                        await SdkDatabaseHelper.ActualizarTipoPersonaAsync(db, tipoEsperado, id, tx);
                    }

                    beIdsActualizados.Add(id);
                    if (origen == "Cliente") clientesCorregidos++; else proveedoresCorregidos++;
                }
            }

            // The commit happens only after both lists are processed. Any exception rolls
            // everything back, a failed rollback is ignored, and the original exception is
            // rethrown to the outer 500 handler.
            try
            {
                await ProcesarRows(clientes, "Cliente");
                await ProcesarRows(proveedores, "Proveedor");

                if (tx != null)
                    await tx.CommitAsync();
            }
            catch
            {
                if (tx != null)
                {
                    try
                    {
                        await tx.RollbackAsync();
                    }
                    catch { }
                }
                throw;
            }
            finally
            {
                tx?.Dispose();
            }

            // The totals count every row loaded, including rows skipped for RFC length or generic
            // status. The same list is returned as both inconsistencias and detalle.
            return Ok(new
            {
                success = true,
                dryRun,
                totalRevisados = clientes.Count() + proveedores.Count(),
                clientesRevisados = clientes.Count(),
                proveedoresRevisados = proveedores.Count(),
                inconsistenciasDetectadas = inconsistencias.Count,
                clientesCorregidos,
                proveedoresCorregidos,
                corregidos = clientesCorregidos + proveedoresCorregidos,
                inconsistencias,
                detalle = inconsistencias
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error recalculando TipoPersona de Clientes y Proveedores");
            return StatusCode(500, new { success = false, message = "Error al recalcular tipo de persona." });
        }
    }

    [Authorize(Policy = "Interno")]
    [RequiresPermission("ClientesSDK", "Clientes")]
    [ModuloActivo("MOD_CLIENTES_SDK", "MOD_CLIENTES")]
    [HttpGet("clientes-sdk/buscar-por-rfc")]
    public async Task<IActionResult> BuscarPorRfc([FromQuery] string rfc)
    {
        if (string.IsNullOrWhiteSpace(rfc))
            return BadRequest(new { success = false, message = "RFC requerido." });

        // A missing tenant leaves activeDb empty, so no company is left out as the current one.
        var activeDb = "";
        try
        { activeDb = _companyContext.GetRequiredTenant(); }
        catch { }

        var rfcNorm = rfc.Trim().ToUpperInvariant();
        // An RFC the validator rejects ends with a 200 and an empty coincidencias list instead of
        // a 400.
        if (!RfcValidator.Validar(rfcNorm).EsValido)
            return Ok(new { success = true, coincidencias = new object[0], mensaje = "RFC de busqueda generico - busca manual" });

        try
        {
            // Inactive companies are included, the current one is removed, and entries with the
            // same database name, compared case-insensitively, collapse to the first.
            var empresas = (await _discovery.ListarEmpresasAsync(forceRefresh: false, ct: HttpContext.RequestAborted))
                .Where(e => !string.Equals(e.DbName, activeDb, StringComparison.OrdinalIgnoreCase))
                .GroupBy(e => e.DbName, StringComparer.OrdinalIgnoreCase)
                .Select(g => g.First())
                .ToList();

            // Scope search by user: admins see all; non-admins limited to their assigned companies.
            if (!User.IsInRole("Admin") && !User.IsInRole("Administrador") && !User.IsInRole("SuperAdmin"))
            {
                // A missing claim gives an empty list, so a non-admin without
                // ListaEmpresasPermitidas searches no company at all.
                var permitidas = (User.FindFirst("ListaEmpresasPermitidas")?.Value ?? "")
                    .Split(',', StringSplitOptions.RemoveEmptyEntries)
                    .Select(x => x.Trim()).ToList();
                empresas = empresas.Where(e => permitidas.Contains(e.DbName, StringComparer.OrdinalIgnoreCase)).ToList();
            }

            // Paraleliza: cada empresa abre su propia conexión SQL.
            var tareas = empresas.Select(emp => BuscarEnEmpresaAsync(emp, rfcNorm, HttpContext.RequestAborted)).ToList();
            // All lookups run concurrently. Each returns null instead of throwing, so an
            // unreachable database only drops out of the results and never fails the whole
            // request.
            var arrAgregado = await Task.WhenAll(tareas);
            var coincidencias = arrAgregado.Where(r => r != null).Cast<object>().ToList();

            // empresasConsultadas counts the companies attempted, including ones that failed or
            // had no match.
            return Ok(new
            {
                success = true,
                rfc = rfcNorm,
                empresasConsultadas = empresas.Count,
                coincidencias
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error buscando RFC en todas las empresas");
            return StatusCode(500, new { success = false, message = "Error al buscar cliente en otras empresas." });
        }
    }

    /// <summary>
    /// Builds a connection from the current connection string and the company's database name,
    /// opens it with the request's cancellation token and fetches the customer row for the RFC. The
    /// row is mapped to a flat object in which null address and billing fields become empty
    /// strings.
    /// </summary>
    private async Task<object?> BuscarEnEmpresaAsync(EmpresaInfo emp, string rfc, CancellationToken ct)
    {
        // Every error, including cancellation of the request, is reported as no match for this
        // company.
        try
        {
            using var conn = ClientesSdkDatos.ConexionEmpresa(_connectionString, emp.DbName);
            await conn.OpenAsync(ct);

            var row = await SdkDatabaseHelper.BuscarClientePorRfcAsync(conn, rfc);
            if (row == null) return null;

            // The display name falls back to the database name. TipoClienteID stays nullable,
            // while text fields default to empty strings.
            return new
            {
                empresa = emp.DisplayName ?? emp.DbName,
                dbName = emp.DbName,
                cliente = new
                {
                    nombre = (string)row.Nombre,
                    rfc = (string)row.RFC,
                    calle = (string)(row.DireccionCalle ?? ""),
                    numExt = (string)(row.DireccionNoExt ?? ""),
                    numInt = (string)(row.DireccionNoInt ?? ""),
                    codigoPostal = (string)(row.DireccionCP ?? ""),
                    colonia = (string)(row.Colonia ?? ""),
                    ciudad = (string)(row.Ciudad ?? ""),
                    estado = (string)(row.Estado ?? ""),
                    telefono = (string)(row.TelefonoFijo ?? ""),
                    email = (string)(row.CorreoElectronico ?? ""),
                    customerTypeId = (int?)row.TipoClienteID,
                    usoCfdi = (string)(row.UsoCFDI ?? ""),
                    metodoPago = (string)(row.MetodoPago ?? ""),
                    formaPago = (string)(row.FormaPago ?? ""),
                    regimenFiscal = (string)(row.RegimenFiscal ?? "")
                }
            };
        }
        catch
        {
            // skip empresa (DB sin acceso, offline, etc)
            return null;
        }
    }
}
