/*
 * Exposes HTTP endpoints for each supplier's monthly compliance file: reading a month, uploading,
 * viewing, deleting and changing the status of PDF documents, an aggregated compliance view,
 * fetching SAT and IMSS opinions, and switching their automatic retrieval. Almost every action
 * first resolves the fiscal context through CtxFiscalAsync. That method picks the active company's
 * connection string and RFC once per request and caches them on the instance. The data work is
 * then handed to ExpedienteFiscalServicio. File paths read from records are turned into full paths
 * and used only when they lie under the configured document folder, and exceptions are logged and
 * answered with fixed messages.
 */
using System.IO;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Contabilidad.Servicios;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Contabilidad;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers;

/// <summary>
/// Every action gets the "Interno" policy and the "Cumplimiento" permission from here. The two
/// config setters add a role check on top, so a caller must pass both.
/// </summary>
[Authorize(Policy = "Interno")]
[RequiresPermission("Cumplimiento")]
[ApiController]
public class CumplimientoFiscalController : Controller
{
    private readonly IConnectionStringAccessor _connectionStringAccessor;
    /// <summary>
    /// Expression-bodied, so the accessor is asked again on every use. This is the base connection,
    /// which CtxFiscalAsync may swap for the company's fiscal one.
    /// </summary>
    private string _connectionString => _connectionStringAccessor.GetConexionIBC();
    /// <summary>
    /// Resolved once per controller instance. Every stored document path is checked to sit under
    /// this folder before it is served or deleted.
    /// </summary>
    private readonly string _rutaDocumentosXml;
    private readonly ILogger<CumplimientoFiscalController> _logger;
    private readonly IConfiguration _config;
    private readonly EnlaceComercialPro.Services.BridgeHttpClientFactory _bridgeFactory;

    public CumplimientoFiscalController(
        IConfiguration configuration,
        IConnectionStringAccessor connectionStringAccessor,
        ILogger<CumplimientoFiscalController> logger,
        BridgeHttpClientFactory bridgeFactory)
    {
        _bridgeFactory = bridgeFactory;
        _config = configuration;
        _connectionStringAccessor = connectionStringAccessor;
        _rutaDocumentosXml = ExpedienteFiscalServicio.GetRutaDocumentosXmlBase(configuration);
        _logger = logger;
    }

    // ════════════════════════════════════════════════════════════════════════════
    //  Expediente fiscal — soporte documental de cumplimiento fiscal
    // ════════════════════════════════════════════════════════════════════════════

    /// <summary>Contexto actual: (connectionString, RFC, DbName) de la empresa para el expediente.</summary>
    // Se cachea POR-PETICIÓN (este controller es transient, 1 req).
    private (string ConnStr, string Rfc, string? DbName)? _ctxFiscal;   // null = no resuelto

    /// <summary>
    /// Returns (connection, RFC, DbName) and stores it in _ctxFiscal, so the repeated calls inside
    /// one action resolve the context only once. By default it uses the base connection with the
    /// normalized RFC of the company from ICompanyContext, or a fixed company code when no context
    /// service is available, and DbName stays null.
    /// </summary>
    private async Task<(string ConnStr, string Rfc, string? DbName)> CtxFiscalAsync()
    {
        if (_ctxFiscal.HasValue) return _ctxFiscal.Value;
        var ctxScope = HttpContext?.RequestServices?.GetService(typeof(ICompanyContext)) as ICompanyContext;
        var empresa = ctxScope?.EmpresaActual ?? "1SUPER";
        (string ConnStr, string Rfc, string? DbName) ctx = (_connectionString, ExpedienteFiscalServicio.NormalizarRfc(empresa), null);
        // The context is switched only when per-company accounting is on and the active company
        // has a non-blank Db name. Otherwise the default tuple stands.
        if (ExpedienteFiscalServicio.UsaContabilidadEmpresa(HttpContext?.RequestServices))
        {
            var ambCtx = HttpContext?.RequestServices?.GetService(typeof(IContabilidadEmpresaService)) as IContabilidadEmpresaService;
            var emp = ambCtx == null ? null : await ambCtx.ActualAsync();
            if (emp != null && !string.IsNullOrWhiteSpace(emp.Db))
            {
                // .jus = base FISCAL de la empresa activa; el DbName se conserva en el ctx.
                var connJus = await ExpedienteFiscalServicio.ObtenerConnStrJusDeEmpresaAsync(_connectionString, emp.Db);
                // On this path the uppercased Db name is used as the RFC. The non-null DbName
                // later tells ObtenerOpinionSat which bridge client to create.
                ctx = (connJus, emp.Db.ToUpperInvariant(), emp.Db);
            }
        }
        // The default tuple is cached too, so later calls in the same request never query the
        // services again.
        _ctxFiscal = ctx;
        return ctx;
    }

    /// <summary>Conexión FISCAL sola (ConnStr del ctx fiscal), para los paths fiscal puros.</summary>
    private async Task<string> ConnFiscalAsync()
        => (await CtxFiscalAsync()).ConnStr;

    /// <summary>Expediente mensual de la empresa.</summary>
    [ModuloActivo("MOD_CUMPLIMIENTO", "MOD_CUMPLIMIENTO_GRP")]
    [HttpGet("/api/EnlaceComercialPro/expediente-mensual/{id}/{anio}/{mes}")]
    [NonAction]
    public async Task<IActionResult> GetExpedienteMensual(int id, int anio, int mes)
    {
        try
        {
            var connStr = await ConnFiscalAsync();
            return Ok(await ExpedienteFiscalServicio.LeerExpedienteMensualAsync(connStr, id, anio, mes));
        }
        catch (Exception ex)
        {
            // The exception goes only to the log. The client always receives the same fixed 500
            // text.
            _logger.LogWarning(ex, "[CumpFiscal] Error al cargar expediente mensual");
            return StatusCode(500, "Error al procesar la solicitud.");
        }
    }

    // ── Subir / reemplazar documento del expediente ────────────────────────────
    [EnableRateLimiting("HeavyOpPolicy")]
    [ModuloActivo("MOD_CUMPLIMIENTO", "MOD_CUMPLIMIENTO_GRP")]
    // SEGURIDAD: guardar documentos fiscales exige el token antiforgery (CSRF).
    [HttpPost("/api/EnlaceComercialPro/subir-documento-fiscal")]
    [ValidateAntiForgeryToken]
    [NonAction]
    public async Task<IActionResult> SubirDocumentoFiscal(
        [FromForm] int idProvee, [FromForm] int anio, [FromForm] int mes,
        [FromForm] string tipo, IFormFile archivo)
    {
        // Checks run cheapest first: empty upload, year, month, type and id sign, then the
        // ownership lookup, then size and signature. Invalid requests therefore stop before
        // touching the database or reading the file. If the current year is Y, years 2000 through
        // Y+1 are accepted.
        if (archivo == null || archivo.Length == 0)
            return BadRequest(new { mensaje = "Seleccione un archivo." });
        if (anio < 2000 || anio > DateTime.Now.Year + 1) return BadRequest(new { mensaje = "Año inválido." });
        if (mes < 1 || mes > 12) return BadRequest(new { mensaje = "Mes inválido." });
        // Normalizing before the membership test lets padded or lowercase type names pass, and
        // they are stored in upper case. A null type becomes empty and fails the test.
        tipo = (tipo ?? "").Trim().ToUpperInvariant();
        if (!ExpedienteFiscalServicio.TiposDocumento.Contains(tipo)) return BadRequest(new { mensaje = "Tipo de documento inválido." });
        if (idProvee < 0) return BadRequest(new { mensaje = "Proveedor inválido." });

        // Se verifica que el proveedor destino pertenezca a la conexión fiscal de la sesión.
        // IdProvee=0 (expediente global de la empresa) se conserva sin verificar.
        if (idProvee > 0)
        {
            // Only ids above zero are looked up. Id 0, the company-wide file, skips the ownership
            // check.
            var connBindP = await ConnFiscalAsync();
            var perteneceP = await ExpedienteFiscalServicio.ProveedorPerteneceAsync(connBindP, idProvee);
            if (!perteneceP) return BadRequest(new { mensaje = "El proveedor no pertenece al cliente de su sesión." });
        }
        // 10 * 1024 * 1024 = 10,485,760 bytes. A file of exactly that size passes, and one byte
        // more is rejected.
        if (archivo.Length > 10 * 1024 * 1024) return BadRequest(new { mensaje = "Archivo demasiado grande (máx. 10MB)." });

        // SEGURIDAD: sniff de firma real (PDF) — no confiar solo en la extensión.
        using (var stream = archivo.OpenReadStream())
        {
            // Only the first four bytes are compared with the fixed signature. A file shorter than
            // four bytes fails because the read returns fewer than 4. The stream is disposed
            // before the full copy below.
            var header = new byte[4];
            if (await stream.ReadAsync(header, 0, 4) < 4 ||
                header[0] != 0x25 || header[1] != 0x50 || header[2] != 0x44 || header[3] != 0x46)
                return BadRequest(new { mensaje = "El archivo no es un PDF válido." });
        }

        byte[] bytes;
        // The whole upload is copied into one in-memory array, bounded by the size check above,
        // before anything is saved.
        using (var buffer = new MemoryStream())
        {
            await archivo.CopyToAsync(buffer);
            bytes = buffer.ToArray();
        }

        try
        {
            // Only the RFC is taken from the tuple. The ConnFiscalAsync calls that follow reuse
            // the cached context, so connId and connS are the same string.
            var (_, rfcEmpresa, _) = await CtxFiscalAsync();
            var connId = await ConnFiscalAsync();
            // The supplier's RFC is read before saving and captured by the detection callback
            // below, so detection can compare it with what it finds in the document.
            var rfcEsperado = await ExpedienteFiscalServicio.ObtenerRfcProveedorAsync(connId, idProvee);
            // IAIService se resuelve per-request desde el scope: nullable = el OCR interno
            // se desactiva si no hay scope.
            var ai = HttpContext.RequestServices.GetService<IAIService>();
            var connS = await ConnFiscalAsync();
            // The lambda lets GuardarDocumentoAsync run type and validity-date detection on a path
            // it supplies. The type, expected RFC, configuration, AI service and logger are bound
            // here, and the outcome comes back as (estatus, detalle).
            var (estatus, detalle) = await ExpedienteFiscalServicio.GuardarDocumentoAsync(connS, _rutaDocumentosXml, rfcEmpresa, idProvee, anio, mes, tipo, bytes,
                User.Identity?.Name ?? "Sistema", ruta => ExpedienteFiscalServicio.DetectarDocumentoYFechaVigenciaAsync(ruta, tipo, rfcEsperado, _config, ai, _logger), _logger);
            // The message is "Documento " + lowercased status + ": " + detail. A null status
            // leaves that word empty, e.g. "Documento : detalle".
            return Ok(new { success = true, estatus = estatus, detalle = detalle, mensaje = "Documento " + estatus?.ToLowerInvariant() + ": " + detalle });
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "[CumpFiscal] Error al subir documento");
            return StatusCode(500, new { mensaje = "Error al guardar el documento." });
        }
    }

    // ── Ver / descargar un documento (atado a la ruta del registro, no a GetFiles(*)) ──
    [ModuloActivo("MOD_CUMPLIMIENTO", "MOD_CUMPLIMIENTO_GRP")]
    [HttpGet("/api/EnlaceComercialPro/ver-archivo")]
    [NonAction]
    public async Task<IActionResult> VerArchivo([FromQuery] int id)
    {
        // The record id is the only input. The file path comes from the stored record, never from
        // the request.
        if (id <= 0) return NotFound();
        var connS = await ConnFiscalAsync();
        var ruta = await ExpedienteFiscalServicio.ObtenerRutaDocumentoAsync(connS, id);
        if (string.IsNullOrEmpty(ruta)) return NotFound();
        string baseDir, rutaRes;
        baseDir = Path.GetFullPath(_rutaDocumentosXml);
        // GetFullPath throws on a malformed stored path, which is answered with 400.
        try { rutaRes = Path.GetFullPath(ruta); }
        catch { return BadRequest(); }
        // Appending the separator before the prefix test rejects sibling folders that share the
        // prefix. With base C:\docs, C:\docs2\a.pdf is refused while C:\docs\a.pdf passes, and
        // case is ignored.
        if (!rutaRes.StartsWith(baseDir + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)) return Forbid();   // confinar a la carpeta configurada
        if (!System.IO.File.Exists(rutaRes)) return NotFound();
        // The stream is opened read-only and handed to the file result, which disposes it after
        // writing the response. It is always served as application/pdf.
        return File(new FileStream(rutaRes, FileMode.Open, FileAccess.Read), "application/pdf");
    }

    // ── Eliminar documento del expediente (y eliminar su registro) ──
    [ModuloActivo("MOD_CUMPLIMIENTO", "MOD_CUMPLIMIENTO_GRP")]
    [HttpDelete("/api/EnlaceComercialPro/eliminar-documento-fiscal")]
    [ValidateAntiForgeryToken]
    [NonAction]
    public async Task<IActionResult> EliminarDocumentoFiscal(int idProvee, int anio, int mes, string tipo, string? pin = null, string? motivo = null)
    {
        tipo = (tipo ?? "").Trim().ToUpperInvariant();
        if (idProvee < 0 || !ExpedienteFiscalServicio.TiposDocumento.Contains(tipo)) return BadRequest("Parámetros inválidos.");
        // A blank reason becomes null. Otherwise it is trimmed and cut to 500 characters, so a
        // 620-character reason keeps its first 500.
        motivo = string.IsNullOrWhiteSpace(motivo) ? null
            : motivo.Trim().Length > 500 ? motivo.Trim().Substring(0, 500) : motivo.Trim();
        try
        {
            var connS = await ConnFiscalAsync();
            // The record is read before deleting because its path and status are still needed
            // afterwards for the file removal and the notification text.
            var mapa = await ExpedienteFiscalServicio.ObtenerDocumentoAsync(connS, idProvee, anio, mes, tipo);
            if (mapa == null) return NotFound("No existe el documento.");
            // Rows are deleted before the file. If the file delete then fails, the record is gone
            // while the file stays on disk, and this is only logged.
            var filas = await ExpedienteFiscalServicio.EliminarDocumentoAsync(connS, idProvee, anio, mes, tipo);
            var ruta = mapa["RutaArchivo"] as string;
            // Intentar borrar el archivo físico (confinado a la carpeta configurada).
            var baseDir = Path.GetFullPath(_rutaDocumentosXml);
            string? rutaResN = null;
            // A null path becomes an empty string, which GetFullPath rejects by throwing. rutaResN
            // then stays null and the file step is skipped.
            try { rutaResN = Path.GetFullPath(ruta ?? ""); }
            catch { /* ruta inválida: el borrado lógico sigue */ }
            // The same confinement rule as VerArchivo applies. The file is removed only if it
            // resolves inside the base folder and exists.
            if (rutaResN != null && rutaResN.StartsWith(baseDir + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) && System.IO.File.Exists(rutaResN))
            {
                try { System.IO.File.Delete(rutaResN); }
                catch (Exception exArchivo) { _logger.LogError(exArchivo, "[CumpFiscal] No se pudo borrar el archivo físico del documento"); }
            }
            // A failed notification is logged and swallowed, so the response is still 200 once the
            // rows are deleted.
            try
            {
                var usuario = User?.Identity?.Name ?? "Sistema";
                var ip = HttpContext?.Connection?.RemoteIpAddress?.ToString() ?? "";
                // The month is zero-padded by {mes:00} (3 becomes 03). The deleted row count and
                // the file name alone, not the full path, go into the text.
                await ExpedienteFiscalServicio.RegistrarNotificacionAsync(connS, usuario, "EXPEDIENTE_ELIMINADO",
                    $"Documento eliminado: proveedor {idProvee} {anio}-{mes:00} {tipo}, estatus {Convert.ToString(mapa["Estatus"])}, archivo {Path.GetFileName(ruta ?? "")}, registros {filas}, motivo: {motivo ?? "(sin motivo)"}",
                    ip);
            }
            catch (Exception exN) { _logger.LogError(exN, "[CumpFiscal] No se pudo registrar la notificación de eliminación"); }
            // The structured audit line is written whether or not the notification above
            // succeeded.
            _logger.LogInformation("[AUDITORÍA] Documento fiscal eliminado: USUARIO={User} TIPO={Tipo} PROVEEDOR={Prov} {Anio}-{Mes} MOTIVO={Motivo}",
                User?.Identity?.Name, tipo, idProvee, anio, mes, motivo);
            return Ok();
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "[CumpFiscal] Error al eliminar documento");
            return StatusCode(500, "Error al procesar la solicitud.");   // mensaje de error fijo (seguridad)
        }
    }

    // ── Estatus: documento "en trámite" (sin vigencia) ────────────────────────
    [ModuloActivo("MOD_CUMPLIMIENTO", "MOD_CUMPLIMIENTO_GRP")]
    [HttpPost("/api/EnlaceComercialPro/estatus-documento-fiscal")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EstatusDocumentoFiscal(
        [FromForm] int idProvee, [FromForm] int anio, [FromForm] int mes,
        [FromForm] string tipo, [FromForm] string estatus)
    {
        // Only these three statuses are accepted, after trimming and uppercasing.
        estatus = (estatus ?? "").Trim().ToUpperInvariant();
        if (estatus != "EN_TRAMITE" && estatus != "VIGENTE" && estatus != "SIN_DOCUMENTO")
            return BadRequest(new { mensaje = "Estatus inválido." });
        tipo = (tipo ?? "").Trim().ToUpperInvariant();
        if (idProvee < 0 || !ExpedienteFiscalServicio.TiposDocumento.Contains(tipo)) return BadRequest(new { mensaje = "Tipo de documento inválido." });
        try
        {
            var connS = await ConnFiscalAsync();
            // Item1 is the current status and Item2 the log text. A null status means no record
            // matches.
            var mapaExp = await ExpedienteFiscalServicio.ObtenerEstatusYBitacoraAsync(connS, idProvee, anio, mes, tipo);
            if (mapaExp.Item1 == null) return NotFound(new { mensaje = "No existe el documento." });
            // BITACORA-DIAGNOSTICA — trazabilidad del cambio de estatus (quién, cuándo).
            var actor = User.Identity?.Name ?? "Sistema";
            const string separadorBitacora = "\n";
            const string prefijoEstatus = "[ESTATUS]";
            // Only the newest "[ESTATUS]" line is kept. For a log of "[ESTATUS] old\nnote", previa
            // is "note" and the result is "[ESTATUS] new\nnote". A log starting with the prefix
            // but holding no newline leaves previa empty. A log not starting with the prefix is
            // kept whole under the new line.
            var bitacora = mapaExp.Item2 ?? "";
            var idx = bitacora.IndexOf(separadorBitacora, StringComparison.Ordinal);
            var previa = bitacora.StartsWith(prefijoEstatus, StringComparison.Ordinal)
                ? (idx >= 0 ? bitacora.Substring(idx + separadorBitacora.Length) : "")
                : bitacora;
            // Uses the server's local clock to the minute.
            var nuevaBitacora = $"{prefijoEstatus} Cambio de estatus por {actor} el {DateTime.Now:yyyy-MM-dd HH:mm}"
                              + (previa.Length > 0 ? separadorBitacora + previa : "");
            // Truncation keeps the start, so the newest status line survives and the oldest text
            // is cut off.
            if (nuevaBitacora.Length > ExpedienteFiscalServicio.BitacoraMaxLength)
                nuevaBitacora = nuevaBitacora.Substring(0, ExpedienteFiscalServicio.BitacoraMaxLength);
            // Zero affected rows also gives 404, which covers a record removed between the read
            // above and this update.
            var afectadas = await ExpedienteFiscalServicio.ActualizarEstatusAsync(connS, idProvee, anio, mes, tipo, estatus, nuevaBitacora);
            if (afectadas == 0) return NotFound(new { mensaje = "No existe el documento." });
            try
            {
                // The text carries both the old status (Item1) and the new one.
                await ExpedienteFiscalServicio.RegistrarNotificacionAsync(connS, actor, "EXPEDIENTE_ESTATUS",
                    $"Cambio de estatus: proveedor {idProvee} {anio}-{mes:00} {tipo}, de {mapaExp.Item1} a {estatus}",
                    HttpContext?.Connection?.RemoteIpAddress?.ToString() ?? "");
            }
            catch (Exception exN) { _logger.LogError(exN, "[CumpFiscal] No se pudo registrar la notificación de estatus"); }
            return Ok(new { success = true, estatus = estatus });
        }
        catch (Exception ex)
        {
            // Errors here go through ErrorReporter with the controller and action names, not
            // through the logger.
            ErrorReporter.Reportar(HttpContext, ex, "CumplimientoFiscal", "EstatusDocumentoFiscal");
            return StatusCode(500, new { mensaje = "Error al procesar la solicitud." });
        }
    }

    // ════════════════════════════════════════════════════════════════════════════
    //  Dashboard de cumplimiento — vista agregada de la empresa
    // ════════════════════════════════════════════════════════════════════════════

    [ModuloActivo("MOD_CUMPLIMIENTO", "MOD_CUMPLIMIENTO_GRP")]
    [HttpGet("/api/EnlaceComercialPro/cumplimiento-proveedores")]
    [NonAction]
    public async Task<IActionResult> GetCumplimientoProveedores([FromQuery] int? anio = null, [FromQuery] int? mes = null)
    {
        // The year defaults to the current one and gets the same range check as the upload. A null
        // month passes through unchanged.
        var a = anio ?? DateTime.Now.Year;
        if (a < 2000 || a > DateTime.Now.Year + 1) return BadRequest(new { mensaje = "Año inválido." });
        if (mes.HasValue && (mes.Value < 1 || mes.Value > 12)) return BadRequest(new { mensaje = "Mes inválido." });
        try
        {
            // Reads through the resolved fiscal context, like the other actions.
            var connS = await ConnFiscalAsync();
            return Ok(await ExpedienteFiscalServicio.ObtenerCumplimientoProveedoresAsync(connS, a, mes));
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "[CumpFiscal] Error al obtener el cumplimiento de proveedores");
            return StatusCode(500, "Error al obtener el cumplimiento.");
        }
    }

    // ════════════════════════════════════════════════════════════════════════════
    //  Opinión de cumplimiento 32-D del SAT desde la app
    // ════════════════════════════════════════════════════════════════════════════

    [EnableRateLimiting("HeavyOpPolicy")]
    [ModuloActivo("MOD_CUMPLIMIENTO", "MOD_CUMPLIMIENTO_GRP")]
    [HttpPost("/api/EnlaceComercialPro/obtener-opinion-sat")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> ObtenerOpinionSat()
    {
        try
        {
            // DbName is non-null only when CtxFiscalAsync took the per-company accounting path.
            var (connS, rfcEmpresa, dbName) = await CtxFiscalAsync();
            HttpClient http;
            if (dbName != null)
            {
                // Both branches use a three-minute timeout. They differ only in which bridge the
                // factory targets.
                http = _bridgeFactory.CreateForDefaultBridge(TimeSpan.FromMinutes(3));
            }
            else
            {
                http = _bridgeFactory.Create(TimeSpan.FromMinutes(3));
            }

            // The client is disposed when this block ends. The year and month in the response come
            // from the server clock at response time.
            using (http)
            {
                var (ok, estatus, mensaje) = await ExpedienteFiscalServicio.ObtenerOpinionDelSatAsync(connS, _rutaDocumentosXml, rfcEmpresa, http, User.Identity?.Name ?? "Sistema", _logger, dbName);
                return Ok(new { success = ok, estatus = estatus, mensaje = mensaje, anio = DateTime.Now.Year, mes = DateTime.Now.Month });
            }
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "[CumpFiscal] Error al obtener la opinión del SAT");
            return StatusCode(500, new { success = false, mensaje = "No se pudo obtener la opinión del SAT." });   // mensaje de error fijo (seguridad)
        }
    }

    // ── Auto-obtención 32-D (D.2.6) GET/POST config ─────────────

    [ModuloActivo("MOD_CUMPLIMIENTO", "MOD_CUMPLIMIENTO_GRP")]
    [HttpGet("/api/EnlaceComercialPro/opinion-sat-config")]
    public async Task<IActionResult> GetOpinionSatConfig()
    {
        try
        {
            var connS = await ConnFiscalAsync();
            var m = await ExpedienteFiscalServicio.LeerConfiguracionAsync(connS, new[] { "OpinionSat_Auto", ExpedienteFiscalServicio.CfgUltimoIntento, ExpedienteFiscalServicio.CfgUltimoResultado });
            // auto is true only when the stored value is exactly "1". Missing keys give false and
            // empty strings rather than an error.
            return Ok(new { auto = m.TryGetValue("OpinionSat_Auto", out var a) && a == "1", ultimoIntento = m.TryGetValue(ExpedienteFiscalServicio.CfgUltimoIntento, out var f) ? f : "", ultimoResultado = m.TryGetValue(ExpedienteFiscalServicio.CfgUltimoResultado, out var e) ? e : "" });
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "[CumpFiscal] Error al leer la configuración de la opinión del SAT");
            return StatusCode(500, new { mensaje = "Error al procesar la solicitud." });   // mensaje de error fijo (seguridad)
        }
    }

    /// <summary>
    /// Besides the class policy, the caller must hold one of the three listed roles.
    /// </summary>
    [ModuloActivo("MOD_CUMPLIMIENTO", "MOD_CUMPLIMIENTO_GRP")]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]   // opinión SAT config = ajuste admin (seguridad web-admin)
    [HttpPost("/api/EnlaceComercialPro/opinion-sat-config")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> SetOpinionSatConfig([FromForm] bool auto)
    {
        try
        {
            var connS = await ConnFiscalAsync();
            // Stores "1" or "0", which GetOpinionSatConfig reads back. The notification's empty
            // catch drops any failure, and the setting is already saved by then.
            await ExpedienteFiscalServicio.GuardarConfiguracionAsync(connS, "OpinionSat_Auto", auto ? "1" : "0");
            try { await ExpedienteFiscalServicio.RegistrarNotificacionAsync(connS, User.Identity?.Name, "OPINION_SAT_CONFIG", auto ? "Consulta automática activada." : "Consulta automática desactivada.", HttpContext?.Connection?.RemoteIpAddress?.ToString()); } catch { }
            return Ok(new { success = true, auto = auto });
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "[CumpFiscal] Error al guardar la configuración de la opinión del SAT");
            return StatusCode(500, new { mensaje = "Error al procesar la solicitud." });   // mensaje de error fijo (seguridad)
        }
    }

    // ── Opinión de cumplimiento ante el IMSS ──────────────────────────────
    [EnableRateLimiting("HeavyOpPolicy")]
    [ModuloActivo("MOD_CUMPLIMIENTO", "MOD_CUMPLIMIENTO_GRP")]
    [HttpPost("/api/EnlaceComercialPro/obtener-opinion-imss")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> ObtenerOpinionImss()
    {
        try
        {
            var (connS, rfcEmpresa, _) = await CtxFiscalAsync();
            // RequestAborted is passed so a client disconnect can cancel the retrieval. Unlike the
            // SAT action, no HttpClient is created here.
            var (ok, estatus, mensaje) = await ExpedienteFiscalServicio.ObtenerOpinionDelImssAsync(connS, _rutaDocumentosXml, rfcEmpresa, User.Identity?.Name ?? "Sistema", _logger, HttpContext.RequestAborted);
            return Ok(new { success = ok, estatus = estatus, mensaje = mensaje, anio = DateTime.Now.Year, mes = DateTime.Now.Month });
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "[CumpFiscal] Error al obtener la opinión del IMSS");
            return StatusCode(500, new { success = false, mensaje = "No se pudo obtener la opinión del IMSS." });   // mensaje de error fijo (seguridad)
        }
    }

    [ModuloActivo("MOD_CUMPLIMIENTO", "MOD_CUMPLIMIENTO_GRP")]
    [HttpGet("/api/EnlaceComercialPro/opinion-imss-config")]
    public async Task<IActionResult> GetOpinionImssConfig()
    {
        try
        {
            var connS = await ConnFiscalAsync();
            // The IMSS keys mirror the SAT ones, and absent values get the same false or empty
            // defaults.
            var m = await ExpedienteFiscalServicio.LeerConfiguracionAsync(connS, new[] { "OpinionImss_Auto", ExpedienteFiscalServicio.CfgImssUltimoIntento, ExpedienteFiscalServicio.CfgImssUltimoResultado });
            return Ok(new { auto = m.TryGetValue("OpinionImss_Auto", out var a) && a == "1", ultimoIntento = m.TryGetValue(ExpedienteFiscalServicio.CfgImssUltimoIntento, out var f) ? f : "", ultimoResultado = m.TryGetValue(ExpedienteFiscalServicio.CfgImssUltimoResultado, out var e) ? e : "" });
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "[CumpFiscal] Error al leer la configuración de la opinión del IMSS");
            return StatusCode(500, new { mensaje = "Error al procesar la solicitud." });   // mensaje de error fijo (seguridad)
        }
    }

    /// <summary>
    /// Same extra role requirement as the SAT setter.
    /// </summary>
    [ModuloActivo("MOD_CUMPLIMIENTO", "MOD_CUMPLIMIENTO_GRP")]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]   // opinión IMSS config = ajuste admin (seguridad web-admin)
    [HttpPost("/api/EnlaceComercialPro/opinion-imss-config")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> SetOpinionImssConfig([FromForm] bool auto)
    {
        try
        {
            var connS = await ConnFiscalAsync();
            // Same "1"/"0" storage as the SAT setter. The notification that follows ignores its
            // own failures.
            await ExpedienteFiscalServicio.GuardarConfiguracionAsync(connS, "OpinionImss_Auto", auto ? "1" : "0");
            // Notificación de cambio de config del toggle IMSS (paridad con el SAT).
            try { await ExpedienteFiscalServicio.RegistrarNotificacionAsync(connS, User.Identity?.Name, "OPINION_IMSS_CONFIG", auto ? "Consulta automática activada." : "Consulta automática desactivada.", HttpContext?.Connection?.RemoteIpAddress?.ToString()); } catch { }
            return Ok(new { success = true, auto });
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "[CumpFiscal] Error al guardar la configuración de la opinión del IMSS");
            return StatusCode(500, new { mensaje = "Error al procesar la solicitud." });   // mensaje de error fijo (seguridad)
        }
    }
}
