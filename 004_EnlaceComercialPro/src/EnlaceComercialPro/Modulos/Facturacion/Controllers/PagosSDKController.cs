/*
 * Serves payment receipts to the mobile app. Read endpoints query SQL directly through
 * PagosConsultasDatos. Validate, cancel, stamp, generate and clone requests go to the bridge
 * service built by BridgeHttpClientFactory, and every bridge reply goes through BridgeRespuesta,
 * which either passes the JSON on unchanged or turns it into one error shape. Almost every action
 * that takes a document id first compares the company from the token with the document's company
 * and returns Forbid when both are known and differ. Write actions run local checks, locks or a
 * SQL transaction first, so the bridge only receives requests that passed them.
 */
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Security.Claims;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Modulos.Facturacion.Datos;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Plataforma.Datos;   // CandadosSesion
using EnlaceComercialPro.Services.Security;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

// Pagos SDK — API para la app mobile.
// Python sigue siendo el "cerebro" de negocio vía el BridgeHttpClientFactory existente.
namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    /// <summary>
    /// Every action requires the "Interno" policy and the module requirement declared here. Each
    /// action then adds its own permission, anti-forgery, rate-limit or idempotency attributes on
    /// top.
    /// </summary>
    [Route("api/pagos-sdk")]
    [ApiController]
    [Authorize(Policy = "Interno")]
    [RequiresModule("MOD_PAGOS_SDK", new[] { "MOD_SDK_ERP", "MOD_COMERCIAL" })]
    public class PagosSDKController : ControllerBase
    {
        // The company context supplies the connection string, so every SqlConnection created below
        // targets the database of the current company context.
        private readonly ICompanyContext _companyContext;
        // This is a property rather than a stored string, so it is read again every time a
        // connection is opened.
        private string _connectionString => _companyContext.ConnectionString;
        // Each action creates its own client from this factory and disposes it when the action
        // ends. Long operations set their own Timeout on that client before posting.
        private readonly BridgeHttpClientFactory _bridgeFactory;
        private readonly IConfiguration _config;
        private readonly ILogger<PagosSDKController> _logger;
        private readonly long _empresaId;

        // Timbrar and PrevalidarGenerarPagoAsync both return this message whenever the payment or
        // any invoice uses a currency other than MONEDA_MXN.
        private const string MSG_MONEDA_PAGO = "Por ahora los pagos en moneda extranjera o distinta a la factura deben registrarse en BriteVex.";
        // This currency id is the only one accepted. A null currency on a payment or invoice is
        // read through GetValueOrDefault(MONEDA_MXN), so it passes as this value.
        private const long MONEDA_MXN = 3L;

        // Motivos de cancelación del SAT aceptados.
        private static readonly HashSet<string> _motivosCancelacionSat = new HashSet<string>(StringComparer.Ordinal) { "01", "02", "03", "04" };

        public PagosSDKController(IConfiguration configuration, ILogger<PagosSDKController> logger, BridgeHttpClientFactory bridgeFactory, ICompanyContext companyContext)
        {
            _companyContext = companyContext;
            _config = configuration;
            _logger = logger;
            _bridgeFactory = bridgeFactory;
            _empresaId = configuration.GetValue<long>("EmpresaId", 1L);
        }

        // Accepts either a JSON number or a numeric string. A string that does not parse gives 0
        // instead of throwing. A non-integer number (for example 42.5) or a non-number kind (true,
        // object) makes GetInt64 throw; callers catch that and answer 400 or treat the value as 0.
        private static long JLong(JsonElement el)
        {
            if (el.ValueKind == JsonValueKind.String)
                return long.TryParse(el.GetString() ?? "0", out var l) ? l : 0;
            return el.GetInt64();
        }
        private static int JInt(JsonElement el)
        {
            if (el.ValueKind == JsonValueKind.String)
                return int.TryParse(el.GetString() ?? "0", out var i) ? i : 0;
            return el.GetInt32();
        }

        // Bitácora: usuario interno autenticado e IP de origen.
        private string IpBitacora() => HttpContext?.Connection?.RemoteIpAddress?.ToString() ?? "";
        // Picks the audit user in this order: the Sub claim, then the identity name, then the
        // fixed text "usuario_interno" when neither is present.
        private string UsuarioBitacora() =>
            User?.FindFirst(EmpleadoClaims.Sub)?.Value ?? User?.Identity?.Name ?? "usuario_interno";

        // Filtro de cobros: fechas opcionales (inicio = día completo desde 00:00, fin = hasta el final del día).
        private static PagosConsultasDatos.FiltroCobros FiltroCobros(int clienteId, string inicio, string fin, string search)
        {
            // A null bound means the filter is open on that side. Text that cannot be parsed
            // therefore widens the query instead of failing the request.
            DateTime? ini = null;
            DateTime? hasta = null;

            if (!string.IsNullOrEmpty(inicio))
            {
                // Tries the exact yyyy-MM-dd form with the invariant culture first. Only if that
                // fails does it fall back to a free parse with the server's current culture.
                if (DateTime.TryParseExact(inicio, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out var exacta))
                    ini = exacta;
                else if (DateTime.TryParse(inicio, out var libre))
                    ini = libre;

                // Any start year below 1900 is dropped, which leaves the start bound open.
                if (ini.HasValue && ini.Value.Year < 1900) ini = null;
            }

            if (!string.IsNullOrEmpty(fin))
            {
                // Moves the end to the last whole second of that day, so an end of D becomes D
                // 23:59:59 and the whole day is included.
                if (DateTime.TryParseExact(fin, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out var exacta))
                    hasta = exacta.Date.AddDays(1).AddSeconds(-1);
                else if (DateTime.TryParse(fin, out var libre))
                    hasta = libre.Date.AddDays(1).AddSeconds(-1);

                // An end year below 1900 is likewise dropped, leaving the upper bound open.
                if (hasta.HasValue && hasta.Value.Year < 1900) hasta = null;
            }

            // The client id and the search text go into the filter unchanged. This method only
            // normalizes the two dates.
            return new PagosConsultasDatos.FiltroCobros(clienteId, ini, hasta, search);
        }

        // Reenvía la respuesta del Python bridge VERBATIM y traduce los stack traces a un mensaje
        // genérico (la causa técnica NO se expone al cliente).
        private IActionResult BridgeRespuesta(HttpResponseMessage response, string content, string operacion)
        {
            // An empty or whitespace body is parsed as "{}", so an empty 2xx reply becomes Ok with
            // an empty object. The root is cloned because the JsonDocument is disposed when the
            // using statement ends.
            JsonElement root = default; bool isObj = false;
            // Text that is not valid JSON leaves isObj false, which always sends the reply down
            // the error path.
            try { using var doc = JsonDocument.Parse(string.IsNullOrWhiteSpace(content) ? "{}" : content); root = doc.RootElement.Clone(); isObj = root.ValueKind == JsonValueKind.Object; }
            catch { isObj = false; }

            // A reply counts as success only if the status is 2xx, the body is a JSON object, and
            // "success" is either true or missing. For example, 200 with {"success":false}, or 200
            // with an array body, both become errors.
            bool hasSuccess = isObj && root.TryGetProperty("success", out _);
            bool successTrue = isObj && root.TryGetProperty("success", out var sEl) && sEl.ValueKind == JsonValueKind.True;
            if (response.IsSuccessStatusCode && isObj && (successTrue || !hasSuccess))
                return Ok(root);

            // Stack trace real → log para soporte (con extracto del body); al cliente mensaje limpio.
            var bodyTxt = content ?? "";
            // Only the first 400 characters of the body are logged, with "..." appended when it is
            // longer.
            if (bodyTxt.Length > 400) bodyTxt = bodyTxt[..400] + "...";
            _logger.LogError("PagosSDK: bridge {Op} status={Status} body(400)={Body}", operacion, (int)response.StatusCode, bodyTxt);

            // Uses a readable business message from the body when one exists. Otherwise the
            // message is "<operacion> no se pudo procesar".
            var realMsg = isObj ? ExtraerMensajeNegocio(root) : null;
            if (string.IsNullOrEmpty(realMsg)) realMsg = $"{operacion} no se pudo procesar";
            // A 2xx reply that failed the success test, or any status below 400, is reported as
            // 422. Statuses of 400 and above are passed through: a 302 becomes 422, a 404 stays
            // 404, a 500 stays 500.
            var status = response.IsSuccessStatusCode
                ? 422
                : (int)(response.StatusCode < System.Net.HttpStatusCode.BadRequest ? 422 : (int)response.StatusCode);
            // A numeric "folio" in the body is returned as financialOperationId. A missing,
            // non-numeric or out-of-range folio gives 0.
            var folio = 0L;
            if (isObj && root.TryGetProperty("folio", out var fEl) && fEl.ValueKind == JsonValueKind.Number) fEl.TryGetInt64(out folio);
            // The same text is placed in mensaje, message and error, so clients that read any one
            // of these keys all get it.
            return StatusCode(status, new { success = false, mensaje = realMsg, message = realMsg, error = realMsg, financialOperationId = folio });
        }

        // Marcas típicas de traza/excepción de Python o .NET (nunca mensaje de usuario).
        private static readonly string[] _marcasTecnicas = new[] {
            "traceback", "exception", "herramienta_", ".py", "self.", "line ",
            "0x0", ".cpp", "at system.", "erroresfacturas.cpp", "stack trace"
        };

        // Extrae un mensaje de negocio legible del JSON del bridge (descarta trazas técnicas).
        private static string? ExtraerMensajeNegocio(JsonElement root)
        {
            // Keys are tried in this fixed order. The first string that is non-empty after
            // trimming and contains none of the technical markers is used.
            foreach (var key in new[] { "diagnostico", "message", "mensaje", "error" })
            {
                if (root.TryGetProperty(key, out var p) && p.ValueKind == JsonValueKind.String)
                {
                    var s = (p.GetString() ?? "").Trim();
                    if (string.IsNullOrEmpty(s)) continue;
                    var low = s.ToLowerInvariant();
                    // Markers are matched as lowercase substrings anywhere in the text. A message
                    // that merely contains a word such as "exception" is therefore skipped and the
                    // next key is tried.
                    if (_marcasTecnicas.Any(m => low.Contains(m))) continue; // traza técnica → ignorar
                    // Longer messages are cut to 500 characters plus "...".
                    return s.Length > 500 ? s[..500] + "..." : s;
                }
            }
            // Null makes BridgeRespuesta fall back to its generic per-operation text.
            return null;
        }

        // ================================================================
        // LISTADO Y DETALLE
        // ================================================================
        [HttpGet("listar")]
        [RequiresPermission(new[] { "PagosSDK" })]
        public async Task<IActionResult> Listar(int clienteId, int offset = 0, int limit = 50, string inicio = "", string fin = "", string search = "")
        {
            // The query-string clienteId is passed to GetEmpresaIdFromToken and replaced by the
            // result. When that result is null, 0 is used.
            var empresaResuelta = User.GetEmpresaIdFromToken(clienteId);
            clienteId = empresaResuelta.HasValue ? (int)empresaResuelta.Value : 0;
            // The stopwatch covers building the filter and running the query. Its value is logged
            // and returned in the X-Tiempo-Ms header.
            var sw = Stopwatch.StartNew();
            try
            {
                using var db = new SqlConnection(_connectionString);
                var filtro = FiltroCobros(clienteId, inicio, fin, search);
                // offset and limit are passed to the query exactly as received; this method does
                // not bound them.
                var rows = await PagosConsultasDatos.ListarCobrosAsync(db, filtro, offset, limit);
                sw.Stop();
                // The rows are materialized once, so the logged count and the returned list come
                // from the same enumeration.
                var lista = rows.ToList();
                _logger.LogInformation("PagosSDK.Listar {Ms}ms filas={Filas} CliID={CliID} offset={Offset} limit={Limit} search={Search} ini={Ini} fin={Fin}",
                    sw.ElapsedMilliseconds, lista.Count, clienteId, offset, limit, search, filtro.Ini, filtro.Fin);
                Response.Headers["X-Tiempo-Ms"] = sw.ElapsedMilliseconds.ToString();
                return Ok(lista);
            }
            catch (Exception ex)
            {
                sw.Stop();
                _logger.LogError(ex, "Error listando pagos SDK tras {Ms}ms CliID={CliID} search={Search}", sw.ElapsedMilliseconds, clienteId, search);
                // The client only receives a generic message; the exception goes to the log.
                return StatusCode(500, new { success = false, message = "Ocurrió un error al procesar la solicitud." });
            }
        }

        // ListarCount: total de cobros del cliente (para pintar la barra de progreso en la lista).
        // Mismo universo/filtro de fechas que `Listar`.
        [HttpGet("listar-count")]
        [RequiresPermission(new[] { "PagosSDK" })]
        public async Task<IActionResult> ListarCount(int clienteId, string inicio = "", string fin = "", string search = "")
        {
            // Resolves clienteId the same way Listar does, so the count covers the same set of
            // rows as the list.
            var empresaResuelta = User.GetEmpresaIdFromToken(clienteId);
            clienteId = empresaResuelta.HasValue ? (int)empresaResuelta.Value : 0;
            try
            {
                using var db = new SqlConnection(_connectionString);
                int count = await PagosConsultasDatos.ContarCobrosAsync(db, FiltroCobros(clienteId, inicio, fin, search));
                return Ok(new { total = count });
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Error calculando totales de cobros para barra de progreso CliID={CliID}", clienteId);
                // A failure still returns 200 with total null instead of an error status, so the
                // list itself keeps working.
                return Ok(new { total = (int?)null }); // frontend apaga la barra
            }
        }

        [HttpGet("clientes")]
        [RequiresPermission(new[] { "PagosSDK" })]
        public async Task<IActionResult> ClientesSDK()
        {
            // The client list is scoped only by the company taken from the token; no client id is
            // read from the request.
            var empresaId = User.GetEmpresaIdFromToken(null);
            var sw = Stopwatch.StartNew();
            try
            {
                using var db = new SqlConnection(_connectionString);
                var lista = (await PagosConsultasDatos.ListarClientesAsync(db, empresaId)).ToList();
                sw.Stop();
                _logger.LogInformation("PagosSDK.Clientes {Ms}ms filas={Filas}", sw.ElapsedMilliseconds, lista.Count);
                Response.Headers["X-Tiempo-Ms"] = sw.ElapsedMilliseconds.ToString();
                return Ok(lista);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error listando clientes de pagos SDK tras {Ms}ms", sw.ElapsedMilliseconds);
                // Failures here answer 400, unlike Listar, which answers 500.
                return BadRequest(new { success = false, message = "Ocurrió un error al procesar la solicitud." });
            }
        }

        // Access to this document is checked by the RequiresOwnership attribute on "id" instead of
        // the inline company comparison used by the other actions.
        [HttpGet("detalle/{id}")]
        [RequiresPermission(new[] { "PagosSDK" })]
        [RequiresOwnership(ResourceType.Pago, "id")]
        public async Task<IActionResult> Detalle(long id)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                // The header, items and taxes are read one after another on the same connection. A
                // failure in any of these three gives a 500.
                var documento = await PagosConsultasDatos.ObtenerDocumentoAsync(db, id);
                var partidas = await PagosConsultasDatos.ObtenerPartidasAsync(db, id);
                var impuestos = await PagosConsultasDatos.ObtenerImpuestosAsync(db, id);
                object? relaciones = null;
                // Relations are optional. If they fail to load, relaciones stays null and the
                // response is still 200.
                try
                {
                    relaciones = await PagosConsultasDatos.ObtenerRelacionesAsync(db, id);
                }
                catch
                {
                }
                return Ok(new { documento, partidas, impuestos, relaciones });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error obteniendo el detalle del pago SDK");
                return StatusCode(500, new { success = false, message = "No se pudo obtener el detalle del pago." });
            }
        }

        // The company check lets the request through whenever either company id is null, and
        // returns Forbid only when both are present and differ.
        [HttpGet("validar/{id}")]
        [RequiresPermission(new[] { "PagosSDK" })]
        public async Task<IActionResult> ValidarPreTimbrado(long id)
        {
            try
            {
                var empresaToken = User.GetEmpresaIdFromToken(null);
                using var db = new SqlConnection(_connectionString);
                var empresaDocumento = await PagosConsultasDatos.ObtenerEmpresaIdDocumentoAsync(db, id);
                if (empresaToken.HasValue && empresaDocumento.HasValue && empresaDocumento.Value != empresaToken.Value)
                    return Forbid();

                using var client = _bridgeFactory.Create();
                // The bridge's validation reply is returned through BridgeRespuesta, so a reply
                // that fails the success test reaches the client as an error status.
                var response = await client.GetAsync($"/pagos/{id}/validar");
                var content = await response.Content.ReadAsStringAsync();
                return BridgeRespuesta(response, content, "Validación");
            }
            catch (Exception ex)
            {
                // Errors go through HttpContext.RegistrarError instead of the controller logger.
                HttpContext.RegistrarError(ex, "PagosSDK", "ValidarPreTimbrado");
                return StatusCode(500, new { success = false, mensaje = "Ocurrió un error al procesar la solicitud." });
            }
        }

        [HttpGet("rastrear/{id}")]
        [RequiresPermission(new[] { "PagosSDK" })]
        public async Task<IActionResult> Rastrear(long id)
        {
            try
            {
                var empresaToken = User.GetEmpresaIdFromToken(null);
                using var db = new SqlConnection(_connectionString);
                var empresaDocumento = await PagosConsultasDatos.ObtenerEmpresaIdDocumentoAsync(db, id);
                if (empresaToken.HasValue && empresaDocumento.HasValue && empresaDocumento.Value != empresaToken.Value)
                    return Forbid();

                // The trace row is read dynamically and wrapped in a one-element list, so the
                // client always gets an array when a trace exists.
                dynamic rastreo = await PagosConsultasDatos.ObtenerRastreoAsync(db, id);
                if (rastreo != null)
                    return Ok(new List<object> { rastreo });

                // A missing trace gives 404 with a message instead of an empty array.
                return NotFound(new { success = false, message = "No se encontró el rastreo del pago." });
            }
            catch (Exception ex)
            {
                HttpContext.RegistrarError(ex, "PagosSDK", "Rastrear");
                return StatusCode(500, new { success = false, message = "Ocurrió un error al procesar la solicitud." });
            }
        }

        [HttpGet("poliza/{documentId}")]
        [RequiresPermission(new[] { "PagosSDK" })]
        public async Task<IActionResult> ObtenerPoliza(long documentId)
        {
            try
            {
                var empresaToken = User.GetEmpresaIdFromToken(null);
                using var db = new SqlConnection(_connectionString);
                var empresaDocumento = await PagosConsultasDatos.ObtenerEmpresaIdDocumentoAsync(db, documentId);
                if (empresaToken.HasValue && empresaDocumento.HasValue && empresaDocumento.Value != empresaToken.Value)
                    return Forbid();

                // A payment without a journal entry answers 200 with success false, not 404.
                dynamic poliza = await PagosConsultasDatos.ObtenerPolizaAsync(db, documentId);
                if (poliza == null)
                    return Ok(new { success = false, message = "El pago no tiene póliza." });

                // PolizaID is read from the dynamic row and converted to long, and that id is then
                // used to load the entry's transactions.
                long polizaId = Convert.ToInt64((object)poliza.PolizaID);
                var transacciones = await PagosConsultasDatos.ObtenerTransaccionesPolizaAsync(db, polizaId);
                return Ok(new { success = true, poliza = (object)poliza, transacciones });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error obteniendo la póliza del pago SDK");
                return StatusCode(500, new { success = false, message = "No se pudo obtener la póliza." });
            }
        }

        // ================================================================
        // EDICIÓN, CANCELACIÓN Y TIMBRADO
        // ================================================================
        [HttpPost("editar-fecha")]
        [Authorize]
        [RequiresPermission(new[] { "PagosSDK" })]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EditarFecha([FromBody] JsonElement body)
        {
            try
            {
                // The body must be an object that contains both documentId and fecha.
                if (body.ValueKind != JsonValueKind.Object || !body.TryGetProperty("documentId", out var idEl) || !body.TryGetProperty("fecha", out var fechaEl))
                    return BadRequest(new { success = false, message = "Solicitud inválida." });

                long documentId;
                // A non-numeric string id becomes 0 here. Only a non-integer number or a
                // non-number kind is rejected as an invalid id.
                try { documentId = JLong(idEl); }
                catch { return BadRequest(new { success = false, message = "Id de documento inválido." }); }

                // fecha must be a JSON string parsed with the invariant culture. A number or null
                // produces a null string and is rejected.
                if (!DateTime.TryParse(fechaEl.ValueKind == JsonValueKind.String ? fechaEl.GetString() : null, CultureInfo.InvariantCulture, DateTimeStyles.None, out var nuevaFecha))
                    return BadRequest(new { success = false, message = "Fecha inválida." });

                // The date part is compared with the server's local date. Today is allowed;
                // tomorrow is not.
                if (nuevaFecha.Date > DateTime.Today)
                    return BadRequest(new { success = false, message = "La fecha del pago no puede ser futura." });

                using var db = new SqlConnection(_connectionString);
                // The connection is opened explicitly because BeginTransaction below needs an open
                // connection.
                await db.OpenAsync();

                var empresaToken = User.GetEmpresaIdFromToken(null);
                var empresaDocumento = await PagosConsultasDatos.ObtenerEmpresaIdDocumentoAsync(db, documentId);
                if (empresaToken.HasValue && empresaDocumento.HasValue && empresaDocumento.Value != empresaToken.Value)
                    return Forbid();

                // This first state read happens without a lock, so a cancelled or stamped payment
                // is rejected before a transaction is opened.
                var estado = await PagosEdicionDatos.ObtenerEstadoFechaAsync(db, documentId);
                if (estado == null)
                    return NotFound(new { success = false, message = "Pago no encontrado." });
                if (estado.Cancelado == 1)
                    return BadRequest(new { success = false, message = "El pago está cancelado." });
                if (!string.IsNullOrWhiteSpace(estado.Uuid))
                    return BadRequest(new { success = false, message = "El pago ya está timbrado; no se puede cambiar la fecha." });

                // Everything from the row lock to the commit runs in one transaction, so the
                // checks below see the state held under that lock.
                using var tx = db.BeginTransaction();
                // A negative result from the lock call means another session holds the payment,
                // and the request answers 409.
                if (await PagosEdicionDatos.BloquearCobroAsync(db, tx, documentId) < 0)
                {
                    tx.Rollback();
                    return Conflict(new { success = false, message = "El pago está siendo modificado en otra sesión." });
                }

                // The UUID, the count of later payments and the minimum allowed date are read
                // again under the lock, because the payment may have changed since the unlocked
                // read above.
                var (uuidActual, pagosPosteriores, fechaMinima) = await PagosEdicionDatos.ValidarCambioFechaAsync(db, tx, documentId);
                if (!string.IsNullOrWhiteSpace(uuidActual))
                {
                    tx.Rollback();
                    return BadRequest(new { success = false, message = "El pago ya está timbrado; no se puede cambiar la fecha." });
                }
                if (pagosPosteriores > 0)
                {
                    tx.Rollback();
                    return BadRequest(new { success = false, message = "El pago tiene movimientos posteriores; no se puede cambiar la fecha." });
                }
                // Only the date parts are compared. A new date equal to the minimum is accepted.
                if (fechaMinima.HasValue && nuevaFecha.Date < fechaMinima.Value.Date)
                {
                    tx.Rollback();
                    return BadRequest(new { success = false, message = $"La fecha no puede ser anterior al {fechaMinima.Value:dd/MM/yyyy}." });
                }

                // The date update and its audit entry share the transaction. If either throws,
                // Commit is never reached and disposing the transaction rolls both back.
                await PagosEdicionDatos.ActualizarFechaAsync(db, tx, documentId, nuevaFecha);
                await BitacoraDatos.RegistrarAsync(db, UsuarioBitacora(), "EDITAR_FECHA_PAGO",
                    $"Pago {documentId} folio {estado.Folio} fecha anterior {estado.FechaAnterior:yyyy-MM-dd} nueva {nuevaFecha:yyyy-MM-dd}",
                    IpBitacora(), tx);
                tx.Commit();

                return Ok(new { success = true, message = "Fecha actualizada." });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error editando la fecha del pago SDK");
                return StatusCode(500, new { success = false, message = "No se pudo actualizar la fecha." });
            }
        }

        [HttpPost("cancelar")]
        [Authorize]
        [RequiresPermission(new[] { "PagosSDK" })]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Cancelar([FromBody] JsonElement body)
        {
            try
            {
                if (body.ValueKind != JsonValueKind.Object || !body.TryGetProperty("documentId", out var idEl))
                    return BadRequest(new { success = false, message = "Solicitud inválida." });

                long documentId;
                try { documentId = JLong(idEl); }
                catch { return BadRequest(new { success = false, message = "Id de documento inválido." }); }

                // motivo defaults to "02" when it is missing, not a string, or blank after
                // trimming.
                string motivo = body.TryGetProperty("motivo", out var motivoEl) && motivoEl.ValueKind == JsonValueKind.String
                    ? (motivoEl.GetString() ?? "").Trim()
                    : "02";
                string sustitucion = body.TryGetProperty("uuidSustitucion", out var sustEl) && sustEl.ValueKind == JsonValueKind.String
                    ? (sustEl.GetString() ?? "").Trim()
                    : "";

                if (string.IsNullOrEmpty(motivo)) motivo = "02";
                // Only the four codes in _motivosCancelacionSat are accepted.
                if (!_motivosCancelacionSat.Contains(motivo))
                    return BadRequest(new { success = false, message = "Motivo de cancelación inválido." });

                if (motivo == "01")
                {
                    // Motive "01" needs a valid GUID. It is rewritten in uppercase hyphenated
                    // form, so "abc…" with or without braces reaches the bridge as "ABC…-…".
                    if (!Guid.TryParse(sustitucion, out var uuidSust))
                        return BadRequest(new { success = false, message = "El motivo 01 requiere el UUID del comprobante que sustituye." });
                    sustitucion = uuidSust.ToString("D").ToUpperInvariant();
                }
                else
                {
                    // For any other motive the substitution UUID is cleared, so the bridge only
                    // ever receives one with "01".
                    sustitucion = "";
                }

                PagosEdicionDatos.CobroCancelarRow? cobro;
                // This connection is disposed before the bridge call, so no database connection
                // stays held during the bridge call (up to 120 seconds).
                using (var db = new SqlConnection(_connectionString))
                {
                    var empresaToken = User.GetEmpresaIdFromToken(null);
                    var empresaDocumento = await PagosConsultasDatos.ObtenerEmpresaIdDocumentoAsync(db, documentId);
                    if (empresaToken.HasValue && empresaDocumento.HasValue && empresaDocumento.Value != empresaToken.Value)
                        return Forbid();

                    cobro = await PagosEdicionDatos.ObtenerCobroParaCancelarAsync(db, documentId);
                }

                if (cobro == null)
                    return NotFound(new { success = false, message = "Pago no encontrado." });
                // Checks run in this order: deleted, then already cancelled, then a
                // self-substitution. The last compares the replacing UUID with the payment's own
                // UUID ignoring case.
                if (cobro.Eliminado == 1)
                    return BadRequest(new { success = false, message = "El pago fue eliminado." });
                if (cobro.Cancelado == 1)
                    return BadRequest(new { success = false, message = "El pago ya está cancelado." });
                if (motivo == "01" && string.Equals(sustitucion, (cobro.Uuid ?? "").Trim(), StringComparison.OrdinalIgnoreCase))
                    return BadRequest(new { success = false, message = "El UUID que sustituye no puede ser el del mismo pago." });

                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(120);
                // The body sent to the bridge carries finOpId, motivo and sustitucion, with
                // sustitucion empty unless the motive is "01".
                var payload = new StringContent(JsonSerializer.Serialize(new { finOpId = documentId, motivo, sustitucion }), Encoding.UTF8, "application/json");
                var response = await client.PostAsync("/pagos/cancelar", payload);
                var content = await response.Content.ReadAsStringAsync();

                // The audit entry is written after the bridge replies, whatever the outcome, and
                // includes the HTTP status. It runs on its own connection with no transaction.
                try
                {
                    using var dbLog = new SqlConnection(_connectionString);
                    await BitacoraDatos.RegistrarAsync(dbLog, UsuarioBitacora(), "CANCELAR_PAGO",
                        $"Pago {documentId} folio {cobro.Folio} UUID {cobro.Uuid} motivo {motivo} sustituye {(string.IsNullOrEmpty(sustitucion) ? "-" : sustitucion)} status {(int)response.StatusCode}",
                        IpBitacora(), null);
                }
                catch (Exception ex)
                {
                    // An audit failure is only logged and does not change what the client
                    // receives.
                    _logger.LogWarning(ex, "No se pudo registrar en bitácora la cancelación del pago {DocumentId}", documentId);
                }

                return BridgeRespuesta(response, content, "Cancelación");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error cancelando el pago SDK");
                return StatusCode(500, new { success = false, message = "Ocurrió un error al procesar la solicitud." });
            }
        }

        [HttpPost("timbrar")]
        [EnableRateLimiting("HeavyOpPolicy")]
        [Idempotency]
        [Authorize]
        [RequiresPermission(new[] { "PagosSDK" })]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Timbrar([FromBody] JsonElement body)
        {
            try
            {
                // GetProperty throws when documentId is missing, and the outer catch then answers
                // 500 instead of 400.
                long documentId = JLong(body.GetProperty("documentId"));
                using var db = new SqlConnection(_connectionString);
                await db.OpenAsync();

                var empresaToken = User.GetEmpresaIdFromToken(null);
                var empresaDocumento = await PagosConsultasDatos.ObtenerEmpresaIdDocumentoAsync(db, documentId);
                if (empresaToken.HasValue && empresaDocumento.HasValue && empresaDocumento.Value != empresaToken.Value)
                    return Forbid();

                // Disposal of the session-lock holder is tied to the end of the action through
                // await using.
                await using var candados = new CandadosSesion(db, _logger);
                var clave = CandadosSesion.ClaveTimbrado(documentId);
                // The acquire result for the stamping key is recorded through Anotar. A negative
                // return means another session is stamping this payment, and the request answers
                // 409.
                if (candados.Anotar(clave, await CandadosSesion.AdquirirAsync(db, clave)) < 0)
                    return Conflict(new { success = false, message = "El pago ya se está timbrando en otra sesión." });

                // These local checks run while the lock is held, so two sessions cannot both pass
                // them and reach the bridge for the same payment.
                var rep = await PagosTimbrarDatos.ObtenerRepParaTimbrarAsync(db, documentId);
                if (!rep.Existe)
                    return NotFound(new { success = false, message = "Pago no encontrado." });

                if (rep.Fecha.HasValue && rep.Fecha.Value.Date > DateTime.Today)
                    return BadRequest(new { success = false, message = $"La fecha del pago ({rep.Fecha.Value:dd/MM/yyyy}) es futura; corrígela antes de timbrar." });

                // A null currency counts as MONEDA_MXN. Any linked invoice in another currency
                // (FacturasExt > 0) also blocks stamping.
                if (rep.CurrencyID.GetValueOrDefault(MONEDA_MXN) != MONEDA_MXN || rep.FacturasExt > 0)
                    return BadRequest(new { success = false, message = MSG_MONEDA_PAGO });

                // The payment method is trimmed before the comparison, so " 99 " is rejected as
                // well.
                if ((rep.FormaPago ?? "").Trim() == "99")
                    return BadRequest(new { success = false, message = "El pago no puede timbrarse con forma de pago 99." });

                using var client = _bridgeFactory.Create();
                // Stamping has the longest bridge timeout in this controller, 240 seconds.
                client.Timeout = TimeSpan.FromSeconds(240);
                // The JSON is built by interpolation, which is valid because documentId is a long.
                var payload = new StringContent($"{{\"finOpId\":{documentId}}}", Encoding.UTF8, "application/json");
                var response = await client.PostAsync("/pagos/timbrar", payload);
                var content = await response.Content.ReadAsStringAsync();
                return BridgeRespuesta(response, content, "Timbrado");
            }
            catch (Exception ex)
            {
                HttpContext.RegistrarError(ex, "PagosSDK", "Timbrar");
                return StatusCode(500, new { success = false, message = "Ocurrió un error al procesar la solicitud." });
            }
        }

        // ================================================================
        // GENERAR PAGO
        // ================================================================
        [HttpPost("generar-pago")]
        [EnableRateLimiting("HeavyOpPolicy")]
        [Idempotency]
        [Authorize]
        [RequiresPermission(new[] { "PagosSDK" })]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GenerarPago([FromBody] JsonElement body)
        {
            try
            {
                // The future-date check only applies when fechaPago is a string that parses with
                // the current culture. Otherwise the date is not checked here.
                if (body.TryGetProperty("fechaPago", out var fechaEl) && fechaEl.ValueKind == JsonValueKind.String
                    && DateTime.TryParse(fechaEl.GetString(), out var fecha) && fecha.Date > DateTime.Today)
                    return BadRequest(new { success = false, message = "La fecha del pago no puede ser futura." });

                // On success the bridge receives the normalized JSON from the prevalidation, not
                // the original body.
                var (error, payloadJson) = await PrevalidarGenerarPagoAsync(body);
                if (error != null)
                    return UnprocessableEntity(new { success = false, mensaje = error, message = error, financialOperationId = 0 });

                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(120);
                var payload = new StringContent(payloadJson, Encoding.UTF8, "application/json");
                var response = await client.PostAsync("/pagos/generar", payload);
                var content = await response.Content.ReadAsStringAsync();
                return BridgeRespuesta(response, content, "Generación del pago");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error generando el pago SDK");
                return StatusCode(500, new { success = false, message = "No se pudo generar el pago." });
            }
        }

        // Valida el pago contra las facturas del cliente y devuelve el cuerpo normalizado para el bridge
        // (cada factura con su documentId resuelto). Devuelve (error, null) si no pasa.
        private async Task<(string? error, string? payload)> PrevalidarGenerarPagoAsync(JsonElement body)
        {
            if (body.ValueKind != JsonValueKind.Object)
                return ("Solicitud inválida.", null);

            // A missing or non-integer clienteId becomes 0 and is rejected just below.
            long clienteId = 0;
            if (body.TryGetProperty("clienteId", out var clienteEl))
            {
                try { clienteId = JLong(clienteEl); }
                catch { clienteId = 0; }
            }
            if (clienteId <= 0)
                return ("Falta el cliente del pago.", null);

            // A missing or null currencyId is taken as MONEDA_MXN. An unparseable value gets the
            // currency message, not a generic error.
            long moneda = MONEDA_MXN;
            if (body.TryGetProperty("currencyId", out var monedaEl) && monedaEl.ValueKind != JsonValueKind.Null)
            {
                try { moneda = JLong(monedaEl); }
                catch { return (MSG_MONEDA_PAGO, null); }
            }
            if (moneda != MONEDA_MXN)
                return (MSG_MONEDA_PAGO, null);

            decimal importe = 0m;
            if (body.TryGetProperty("importe", out var importeEl))
            {
                try
                {
                    // Accepts a JSON number or an invariant-culture string: "150.75" gives 150.75.
                    // Bad input becomes 0 and is rejected as a non-positive amount.
                    importe = importeEl.ValueKind != JsonValueKind.String
                        ? importeEl.GetDecimal()
                        : decimal.Parse(importeEl.GetString() ?? "0", CultureInfo.InvariantCulture);
                }
                catch { importe = 0m; }
            }
            if (importe <= 0m)
                return ("El importe del pago debe ser mayor a cero.", null);

            // facturas must be a non-empty array before the database is touched.
            if (!body.TryGetProperty("facturas", out var facturasEl) || facturasEl.ValueKind != JsonValueKind.Array || facturasEl.GetArrayLength() == 0)
                return ("El pago debe aplicarse al menos a una factura.", null);

            // A mutable copy of the body is made so normalized values can be written back.
            // facturasEl and facturasNodo share the same order, which lets the loop read one and
            // write the other by the same index.
            var json = JsonNode.Parse(body.GetRawText())!.AsObject();
            string formaPago = "";
            try
            {
                // A non-string formaPago (for example the number 3) makes GetValue throw and is
                // treated as empty.
                formaPago = json["formaPago"]?.GetValue<string>()?.Trim() ?? "";
            }
            catch
            {
                formaPago = "";
            }
            // "99" is rejected, an empty value becomes "03" in the forwarded JSON, and anything
            // else must be exactly two digits, so "3" or "003" is rejected.
            if (formaPago == "99")
                return ("La forma de pago 99 no es válida para un pago.", null);
            if (formaPago.Length == 0)
                json["formaPago"] = "03";
            else if (!Regex.IsMatch(formaPago, "^[0-9]{2}$"))
                return ("Forma de pago inválida.", null);

            // The null-forgiving operator is sound here because facturas was already checked to be
            // a non-empty array.
            var facturasNodo = json["facturas"]!.AsArray();

            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();

            // Duplicates are tracked by the resolved DocumentID, so the same invoice given once by
            // id and once by folio is still caught.
            var vistas = new HashSet<long>();
            decimal suma = 0m;
            for (int i = 0; i < facturasNodo.Count; i++)
            {
                if (facturasNodo[i] is not JsonObject nodo)
                    return ("Factura inválida en el pago.", null);

                var facturaEl = facturasEl[i];
                string folio = facturaEl.TryGetProperty("folioFactura", out var folioEl) && folioEl.ValueKind == JsonValueKind.String
                    ? (folioEl.GetString() ?? "").Trim()
                    : "";

                long docId = 0;
                // The first positive id among documentId, facturaId and id wins. For
                // {"documentId":0,"id":9} the result is 9; once an id is positive, later keys are
                // skipped.
                foreach (var key in new[] { "documentId", "facturaId", "id" })
                {
                    if (docId <= 0 && facturaEl.TryGetProperty(key, out var docEl) && docEl.ValueKind != JsonValueKind.Null)
                    {
                        try { docId = JLong(docEl); }
                        catch { docId = 0; }
                    }
                }

                // The applied amount is parsed the same way as the payment amount. Bad input gives
                // 0 and is rejected below with the invoice label.
                decimal monto = 0m;
                if (facturaEl.TryGetProperty("importe", out var montoEl))
                {
                    try
                    {
                        monto = montoEl.ValueKind != JsonValueKind.String
                            ? montoEl.GetDecimal()
                            : decimal.Parse(montoEl.GetString() ?? "0", CultureInfo.InvariantCulture);
                    }
                    catch { monto = 0m; }
                }

                // Messages name the invoice by folio when one was sent, otherwise as "Documento
                // #<id>".
                string etiqueta = string.IsNullOrEmpty(folio) ? $"Documento #{docId}" : folio;
                if (monto <= 0m)
                    return ("El importe aplicado a " + etiqueta + " debe ser mayor a cero.", null);

                List<PagosRepDatos.FacturaPagoRow> filas;
                // Both lookups are limited to clienteId. An id is preferred over a folio, and an
                // entry with neither is rejected.
                if (docId > 0)
                    filas = await PagosRepDatos.BuscarFacturaPorIdAsync(db, clienteId, docId);
                else if (!string.IsNullOrEmpty(folio))
                    filas = await PagosRepDatos.BuscarFacturaPorFolioAsync(db, clienteId, folio);
                else
                    return ("Cada factura debe indicar su id o su folio.", null);

                if (filas.Count == 0)
                    return ("No se encontró la factura " + etiqueta + " del cliente.", null);

                // Cancelled rows are ignored. Whatever remains must be exactly one row without a
                // cancellation in process; more than one remaining row means the folio is
                // ambiguous and the client must send an id.
                var vigentes = filas.Where(r => r.Cancelada == 0).ToList();
                if (vigentes.Count == 0)
                    return ("La factura " + etiqueta + " está cancelada.", null);
                if (vigentes.Count == 1 && vigentes[0].CancelacionEnProceso == 1)
                    return ("La factura " + etiqueta + " tiene una cancelación en proceso.", null);
                if (vigentes.Count > 1)
                    return ($"El folio {etiqueta} corresponde a {vigentes.Count} facturas; indica el id de la factura.", null);

                var factura = vigentes[0];
                string nombre = string.IsNullOrEmpty(factura.FolioCompleto) ? etiqueta : factura.FolioCompleto;

                if (!vistas.Add(factura.DocumentID))
                    return ("La factura " + nombre + " está repetida en el pago.", null);
                // A null invoice currency counts as MONEDA_MXN.
                if (factura.CurrencyID.GetValueOrDefault(MONEDA_MXN) != MONEDA_MXN)
                    return ("La factura " + nombre + " no está en pesos.", null);
                if (string.IsNullOrWhiteSpace(factura.Uuid))
                    return ("La factura " + nombre + " no está timbrada.", null);
                // The method is trimmed and compared ignoring case, so "ppd" is accepted. A blank
                // method is reported as "sin definir".
                if (!string.Equals((factura.MetodoPago ?? "").Trim(), "PPD", StringComparison.OrdinalIgnoreCase))
                    return ($"La factura {nombre} tiene método de pago {(string.IsNullOrWhiteSpace(factura.MetodoPago) ? "sin definir" : factura.MetodoPago.Trim())}; solo se registran pagos de facturas PPD.", null);

                int tipoDocumento = factura.DocumentTypeID.GetValueOrDefault();
                // Only the four document type ids listed are accepted. A null type becomes 0 and
                // is rejected.
                if (tipoDocumento != 5 && tipoDocumento != 6 && tipoDocumento != 8 && tipoDocumento != 11)
                    return ("El documento " + nombre + " no admite pagos.", null);

                // A balance of 0.01 or less is treated as fully paid.
                if (factura.Saldo <= 0.01m)
                    return ("La factura " + nombre + " no tiene saldo pendiente.", null);
                // Both sides are rounded to 2 decimals, with a 0.01 tolerance. With a balance of
                // 100.00, an amount of 100.01 passes and 100.02 is rejected.
                if (Math.Round(monto, 2) > Math.Round(factura.Saldo, 2) + 0.01m)
                    return ($"El importe aplicado a {nombre} ({monto:N2}) excede su saldo ({factura.Saldo:N2}).", null);

                suma += monto;
                // The resolved DocumentID is written into the forwarded node, so the bridge gets
                // an id even when the client only sent a folio.
                nodo["documentId"] = factura.DocumentID;
            }

            // The applied total may be less than the payment amount but may not exceed it by more
            // than 0.01. With an amount of 500, 200 + 299.99 passes; 300 + 200.02 = 500.02 >
            // 500.01 is rejected.
            if (Math.Round(suma, 2) > Math.Round(importe, 2) + 0.01m)
                return ($"La suma aplicada a las facturas ({suma:N2}) excede el importe del pago ({importe:N2}).", null);

            // Returned only when every invoice passed. It is the body with formaPago defaulted and
            // each documentId filled in.
            return (null, json.ToJsonString());
        }

        // ================================================================
        // CLONAR REP
        // ================================================================
        [HttpPost("clonar-rep")]
        [Idempotency]
        [EnableRateLimiting("HeavyOpPolicy")]
        [Authorize]
        [RequiresPermission(new[] { "PagosSDK" })]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ClonarRep([FromBody] JsonElement body)
        {
            try
            {
                // This is the same string-only future-date check as in GenerarPago.
                if (body.TryGetProperty("fechaPago", out var fechaEl) && fechaEl.ValueKind == JsonValueKind.String
                    && DateTime.TryParse(fechaEl.GetString(), out var fecha) && fecha.Date > DateTime.Today)
                    return BadRequest(new { success = false, message = "La fecha del pago no puede ser futura." });

                if (body.ValueKind != JsonValueKind.Object || !body.TryGetProperty("finOpId", out var finOpEl))
                    return BadRequest(new { success = false, message = "Falta el pago a clonar." });

                long finOpId;
                // A non-numeric string id becomes 0, and PrevalidarClonarRepAsync then answers
                // 400.
                try { finOpId = JLong(finOpEl); }
                catch { return BadRequest(new { success = false, message = "Id del pago inválido." }); }

                var empresaToken = User.GetEmpresaIdFromToken(null);
                // The connection is used only for the company check and is disposed before
                // prevalidation opens its own.
                using (var db = new SqlConnection(_connectionString))
                {
                    var empresaDocumento = await PagosConsultasDatos.ObtenerEmpresaIdDocumentoAsync(db, finOpId);
                    if (empresaToken.HasValue && empresaDocumento.HasValue && empresaDocumento.Value != empresaToken.Value)
                        return Forbid();
                }

                // The status from the prevalidation (400, 404, 409 or 422) is returned as is.
                var (status, error) = await PrevalidarClonarRepAsync(finOpId);
                if (error != null)
                    return StatusCode(status, new { success = false, mensaje = error, message = error });

                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(180);
                // Unlike GenerarPago, the original body is forwarded unchanged; only finOpId was
                // checked.
                var payload = new StringContent(body.GetRawText(), Encoding.UTF8, "application/json");
                var response = await client.PostAsync("/pagos/clonar-rep", payload);
                var content = await response.Content.ReadAsStringAsync();
                return BridgeRespuesta(response, content, "Clonación del REP");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error clonando el REP");
                return StatusCode(500, new { success = false, message = "No se pudo clonar el REP." });
            }
        }

        // Valida que el REP de origen esté cancelado, sin clon vigente, y que sus facturas sigan admitiendo el pago.
        // Devuelve (status, null) si pasa.
        private async Task<(int status, string? error)> PrevalidarClonarRepAsync(long finOpId)
        {
            // Zero or negative ids, including those coming from unparseable strings, answer 400.
            if (finOpId <= 0)
                return (400, "Falta el pago a clonar.");

            using var db = new SqlConnection(_connectionString);

            var origen = await PagosRepDatos.ObtenerClonOrigenAsync(db, finOpId);
            if (origen == null)
                return (404, "No se encontró el pago a clonar.");

            // The source must have ModuleID 23 and DocumentTypeID 29. Any other pair is reported
            // as not being a payment.
            if (origen.ModuleID != 23L || origen.DocumentTypeID != 29)
                return (422, "El documento no es un pago.");
            if (origen.Eliminado == 1)
                return (422, "El pago fue eliminado.");
            // Only a payment that is already cancelled can be cloned.
            if (origen.Cancelado == 0)
                return (422, "Solo se puede clonar un pago cancelado.");

            // One active clone is enough to block another, and that case answers 409.
            if (await PagosRepDatos.ContarClonesVigentesAsync(db, finOpId) > 0)
                return (409, "El pago ya tiene un clon vigente.");

            var ligas = await PagosRepDatos.ObtenerLigasClonAsync(db, finOpId);
            if (ligas.Count == 0)
                return (422, "El pago no tiene facturas relacionadas.");

            decimal total = 0m;
            foreach (var liga in ligas)
            {
                // Messages name each invoice by folio when it has one, otherwise as "Documento
                // #<id>".
                string etiqueta = !string.IsNullOrEmpty(liga.Folio) ? liga.Folio : $"Documento #{liga.DocumentID}";

                // Each linked invoice must belong to the same client, have ModuleID 21, not be
                // deleted or cancelled, and be stamped. Any failure stops at the first invoice
                // that fails.
                if (liga.BusinessEntityID != origen.BusinessEntityID)
                    return (422, "La factura " + etiqueta + " pertenece a otro cliente.");
                if (liga.ModuleID != 21L || liga.Eliminada == 1)
                    return (422, "La factura " + etiqueta + " ya no está disponible.");
                if (liga.Cancelada == 1)
                    return (422, "La factura " + etiqueta + " está cancelada.");
                if (string.IsNullOrWhiteSpace(liga.Uuid))
                    return (422, "La factura " + etiqueta + " no está timbrada.");
                if (liga.Importe <= 0m)
                    return (422, "El importe aplicado a " + etiqueta + " debe ser mayor a cero.");
                // The checks use SaldoReal with a 0.01 tolerance and no rounding. With a real
                // balance of 80.00, an amount of 80.01 passes and 80.02 is rejected.
                if (liga.SaldoReal <= 0.01m)
                    return (422, "La factura " + etiqueta + " no tiene saldo pendiente.");
                if (liga.Importe > liga.SaldoReal + 0.01m)
                    return (422, $"El importe aplicado a {etiqueta} ({liga.Importe:N2}) excede su saldo ({liga.SaldoReal:N2}).");

                total += liga.Importe;
            }

            // The rounded total of the amounts from the original links may exceed the source
            // payment's Amount by at most 0.01.
            if (Math.Round(total, 2) > Math.Round(origen.Amount, 2) + 0.01m)
                return (422, $"La suma aplicada ({total:N2}) excede el importe del pago ({origen.Amount:N2}).");

            // The status is ignored by the caller whenever the error is null.
            return (0, null);
        }
    }
}
