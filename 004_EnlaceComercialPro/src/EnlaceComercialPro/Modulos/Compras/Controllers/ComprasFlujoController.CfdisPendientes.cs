/*
 * Serves the internal review of supplier CFDIs: it lists pending invoices from a stored procedure,
 * lists open purchase orders and operating expenses they can be assigned to, and returns dashboard
 * counts by color. Fiscal status is checked with the SAT in two ways: BuscarXmlSat posts the UUID
 * to the public verification page and reads markers from the HTML, while the other paths call
 * SatPublicClient through ConsultarEstatusCfdiSatHttpAsync. Assignment gates chain
 * ValidarSatAntesAsignarAsync to ValidarUuidsRelacionadosAsync to
 * GetSatCfdiStatusForAssignmentAsync and turn every failure into a message instead of throwing.
 * All requests share a three-permit semaphore, a 24-hour result cache and a 15-minute cookie
 * string.
 */
using System.Net.Mail;
using System.Security.Claims;
using System.Xml.Linq;
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

/// <summary>
/// Flujo de revisión interna de compras: el recepcionista revisa CFDIs de proveedores,
/// los asigna a OCs o registra como gasto directo, y se envían a Tesorería.
///
/// Compatibilidad SDK ↔ REST:
/// - <c>gastos_operativos</c>, <c>orden_compra</c>, <c>gastos_operativos_det</c>, <c>orden_compra_det</c>.
/// - <c>proveedor_cfdi.Estatus</c> almacena en VARCHAR igual que el SDK ("Pendiente", "Aprobada", etc.).
/// - <c>TipoPartida</c>: 0=Producto, 1=Servicio, 2=Gasto, 3=Inventario, 4=Flete.
/// </summary>
public partial class ComprasFlujoController : ControllerBase
{
    // =======================================================================
    // =============  CFDIs A REVISAR (lista pública interna)  ===============
    // =======================================================================

    /// <summary>Lista CFDIs de proveedores con estatus "Pendiente" para revisión del recepcionista.</summary>
    [HttpGet("cfdis-pendientes")]
    public async Task<IActionResult> ListarPendientes()
    {
        // Called first in this action, as in OrdenesVigentes and Dashboard, with the action name
        // passed as a label to the helper.
        EnlaceComercialPro.Services.SqlIdentityHelper.EnsureSecurityContextSelfHeal(HttpContext, _logger, "ListarPendientes");
        try
        {
            // await using disposes the connection when the action returns, on both the success
            // path and the 500 path.
            await using var db = await _conexiones.GetConnectionAsync(User);

            // El SP devuelve SELECT */ SELECT * — Dapper procesa solo el primer result set.
            var pendientes = (await db.QueryAsync(
                "sp_Compras_ListarCfdisPendientes",
                commandType: System.Data.CommandType.StoredProcedure))
                .Select(x => (object)new
                {
                    // Id, Total and FechaFactura are cast without a null fallback, so a NULL in
                    // any of them makes the dynamic cast throw and the whole request ends in the
                    // 500 branch. The text columns fall back to an empty string, EsEn to false,
                    // EstatusCalculado to "Pendiente" and the coverage figures to zero.
                    Id = (long)x.Id,
                    Empresa = (string?)x.Empresa ?? "",
                    RfcReceptor = (string?)x.RfcReceptor ?? "",
                    UuidFiscal = (string?)x.UuidFiscal ?? "",
                    Tipo = (string?)x.Tipo ?? "",
                    Serie = (string?)x.Serie ?? "",
                    Folio = (string?)x.Folio ?? "",
                    Total = (decimal)x.Total,
                    FechaFactura = (DateTime)x.FechaFactura,
                    RfcProveedor = (string?)x.RfcProveedor ?? "",
                    ProveedorNombre = (string?)x.ProveedorNombre ?? "",
                    EstatusFlujo = (string?)x.EstatusFlujo,
                    DocumentoIdAsignado = (long?)x.DocumentoIdAsignado,
                    ComentariosRevision = (string?)x.ComentariosRevision,
                    MotivoRechazo = (string?)x.MotivoRechazo,
                    FacturaPdfRuta = (string?)x.FacturaPdfRuta,
                    FechaTimbrado = (DateTime?)x.FechaTimbrado,
                    EsEn = (bool?)x.EsEn ?? false,
                    EstatusCalculado = (string?)x.EstatusCalculado ?? "Pendiente",
                    TotalRelacionado = (decimal?)x.TotalRelacionado ?? 0m,
                    PorcentajeCobertura = (decimal?)x.PorcentajeCobertura ?? 0m
                })
                .ToList();

            // Second query on the same connection: the configuration rows for the supplier and
            // client catalogs, singular or plural, with PropietarioCFDI forced to 0 when NULL,
            // sent to the client alongside the pending list.
            var tabla = (await db.QueryAsync(@"
                SELECT Nombre AS TablaProv, ISNULL(PropietarioCFDI,0) AS PropietarioCFDI, Id
                FROM Global.ConfigDatosExternos
                WHERE Nombre IN ('Proveedores','Clientes','Proveedor','Cliente')"))
                .AsList();

            // Both lists go out in one object; an empty stored-procedure result gives an empty
            // pendientes array, not an error.
            return Ok(new { pendientes, tabla });
        }
        catch (Exception ex)
        {
            // Any failure, including a failed cast in the mapping above, is logged and its message
            // returned in a 500 body.
            _logger.LogError(ex, "ComprasFlujo: error listando CFDIs pendientes");
            return StatusCode(500, new { message = ex.Message });
        }
    }

    // =======================================================================
    // =============  PROXY SAT (buscar XML por UUID vía portal público)  ====
    // =======================================================================

    // Cache en memoria de resultados del SAT para evitar hits repetidos. TTL 24h (metadata fiscal rara vez cambia).
    private static readonly System.Collections.Concurrent.ConcurrentDictionary<string, (string result, DateTime at)> _satCache = new();
    /// <summary>
    /// Applies to every cached entry, positive or negative. An older entry is ignored on read and
    /// replaced by the next successful query, since nothing ever removes entries.
    /// </summary>
    private static readonly TimeSpan _satCacheTtl = TimeSpan.FromHours(24);

    // Sesión cacheada con el SAT: cookies ASP.NET_SessionId + TS01... (bypass WAF). TTL 15min.
    private static string? _satCookies;
    /// <summary>
    /// MinValue makes the first call after startup always renew the cookies, because its age is far
    /// beyond the TTL.
    /// </summary>
    private static DateTime _satCookiesFecha = DateTime.MinValue;
    /// <summary>
    /// Once 15 minutes have passed, the next BuscarXmlSat call repeats the initial GET before
    /// posting.
    /// </summary>
    private static readonly TimeSpan _satCookiesTtl = TimeSpan.FromMinutes(15);
    /// <summary>
    /// Shared by BuscarXmlSat and ObtenerCfdiDetalle: at most three of their SAT calls run at once
    /// across all requests, and the rest wait in WaitAsync. Each taker releases in a finally block,
    /// so an exception cannot keep a permit.
    /// </summary>
    private static readonly SemaphoreSlim _satSem = new(3, 3);

    /// <summary>
    /// Busca el estatus y meta del CFDI en el buscador público del SAT.
    /// El portal devuelve el XML firmado cuando se consulta con rfcEmisor+rfcReceptor, pero en la UI pública
    /// solo muestra el estado fiscal, fechas de expedición/certificación, RFCs, monto y efecto del comprobante.
    /// LIMITACIÓN: el XML COMPLETO (con Conceptos detallados) NO está disponible públicamente sin FIEL.
    /// Sin embargo, el metadata nos permite validar que el UUID existe y está vigente antes de guardar.
    /// </summary>
    [HttpPost("buscar-xml-sat")]
    public async Task<IActionResult> BuscarXmlSat([FromBody] BuscarXmlSatRequest req)
    {
        // A missing body or blank UUID returns 200 with success=false rather than 400, so the
        // client reads every outcome from the same fields.
        if (req is null || string.IsNullOrWhiteSpace(req.UuidFiscal))
            return Ok(new { success = false, message = "Falta UUID fiscal." });

        // Trimmed and upper-cased so that the cache key and the later search in the HTML do not
        // depend on how the UUID was typed; " abc" and "ABC" share one entry.
        var uuid = req.UuidFiscal.Trim().ToUpperInvariant();
        // Cache hit (incluye negativos, para no martillar el portal con UUIDs inexistentes)
        if (_satCache.TryGetValue(uuid, out var cached) && (DateTime.UtcNow - cached.at) < _satCacheTtl)
        {
            // Cached answers are served without taking the semaphore and always report
            // success=true, even when the cached text says the UUID was not found.
            return Ok(new { success = true, cached = true, message = cached.result });
        }

        // The wait sits outside the try, so the Release in finally runs only after a permit was
        // really taken.
        await _satSem.WaitAsync();
        // From here on every path, including a timeout, passes through the finally that returns
        // the permit.
        try
        {
            _logger.LogInformation("BuscarXmlSat: consultando metadata SAT UUID {Uuid}", uuid);
            // A new handler and client per call: cookies set by the GET live only in this
            // container, so they are copied into the static string below for later calls to reuse.
            using var handler = new HttpClientHandler { UseCookies = true, CookieContainer = new System.Net.CookieContainer() };
            // Each request is capped at 25 seconds; a timeout throws into the catch, which answers
            // success=false and caches nothing.
            using var http = new HttpClient(handler) { Timeout = TimeSpan.FromSeconds(25) };
            // These headers go with both the GET and the POST of this call.
            http.DefaultRequestHeaders.Add("User-Agent", "Mozilla/5.0 EnlaceComercial/1.0");
            http.DefaultRequestHeaders.Add("Accept", "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8");
            http.DefaultRequestHeaders.Add("Accept-Language", "es-MX,es;q=0.9");

            // Paso 1: GET busqueda (establece cookies TS01 + ASP.NET_SessionId)
            if (string.IsNullOrEmpty(_satCookies) || (DateTime.UtcNow - _satCookiesFecha) >= _satCookiesTtl)
            {
                // Step 1 runs only when the shared cookie string is empty or at least 15 minutes
                // old. Its response body is never read; only the cookies it sets matter.
                using var getMsg = new HttpRequestMessage(HttpMethod.Get, "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx");
                using var getResp = await http.SendAsync(getMsg);
                var cookies = handler.CookieContainer.GetCookies(new Uri("https://verificacfdi.facturaelectronica.sat.gob.mx/"));
                // Flattened into one "name=value; name=value" header so the POST can send it
                // explicitly, including on later calls that skip the GET.
                _satCookies = string.Join("; ", cookies.Cast<System.Net.Cookie>().Select(c => $"{c.Name}={c.Value}"));
                // Stored in UTC, matching the UtcNow comparison that decides the next renewal.
                _satCookiesFecha = DateTime.UtcNow;
                _logger.LogInformation("BuscarXmlSat: cookies renovadas ({N} cookies)", cookies.Count);
            }

            // Paso 2: POST para obtener metadata (NO pedimos XML — solo evaluamos status/fecha/montos)
            using var req2 = new HttpRequestMessage(HttpMethod.Post, "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx");
            // Added as a raw header on the message; when the GET was skipped, the value comes from
            // an earlier call.
            req2.Headers.Add("Cookie", _satCookies);
            // Form post that fills only the UUID field; the emitter and receiver RFC fields, the
            // QR key and the ASP.NET state fields are sent empty.
            req2.Content = new FormUrlEncodedContent(new Dictionary<string, string>
            {
                ["__VIEWSTATE"] = "",
                ["__VIEWSTATEGENERATOR"] = "",
                ["__EVENTVALIDATION"] = "",
                ["ctl00$ContentPlaceHolder1$tbxUUID"] = uuid,
                ["ctl00$ContentPlaceHolder1$tbxRfcEmisor"] = "",
                ["ctl00$ContentPlaceHolder1$tbxRfcReceptor"] = "",
                ["ctl00$ContentPlaceHolder1$hddn_qr_key"] = ""
            });

            using var resp = await http.SendAsync(req2);
            // The body is read whatever the status code is; the status is judged on the next line.
            var html = await resp.Content.ReadAsStringAsync();

            // The answer counts as unusable when the status is not 2xx or the page does not
            // contain the UUID anywhere (case-insensitive). A 200 page without the UUID is treated
            // the same as a 500.
            bool waf = !resp.IsSuccessStatusCode || !html.Contains(uuid, StringComparison.OrdinalIgnoreCase);
            string resultado;
            if (waf)
            {
                // Forzar refresh de cookies en próxima llamada
                _satCookies = null;
                // The cookies were cleared, so the next call repeats the GET. This message is
                // returned with success=true and is not cached.
                resultado = "El SAT no responde o UUID no encontrado en este momento. Reintenta más tarde.";
            }
            else
            {
                // Validamos vigencia por presencia de markers de estatus + RFCs + fechas de la UI pública.
                var marcadores = new List<string>();
                // Each marker is a plain case-insensitive substring test over the whole page, so
                // several can match at once; the list keeps them in this fixed order.
                if (html.Contains("Cancelado", StringComparison.OrdinalIgnoreCase)) marcadores.Add("Cancelado");
                if (html.Contains("Vigente", StringComparison.OrdinalIgnoreCase)) marcadores.Add("Vigente");
                if (html.Contains("No Encontrado", StringComparison.OrdinalIgnoreCase)) marcadores.Add("No Encontrado");
                if (html.Contains("Ingreso", StringComparison.OrdinalIgnoreCase)) marcadores.Add("Ingreso");
                if (html.Contains("Egreso", StringComparison.OrdinalIgnoreCase)) marcadores.Add("Egreso");
                if (html.Contains("Pago", StringComparison.OrdinalIgnoreCase)) marcadores.Add("Pago");
                if (html.Contains("Nomina", StringComparison.OrdinalIgnoreCase)) marcadores.Add("Nomina");

                // Datos adicionales del meta public-facing
                var hasRfc = System.Text.RegularExpressions.Regex.Match(html, @"[A-ZÑ&]{3,4}\d{6}[A-Z0-9]{3}");
                // Takes the first text between ">" and "<" shaped as a capitalized word, a
                // two-digit day, a month abbreviation with a four-digit year and an hh:mm:ss time;
                // group 1 holds it without the brackets.
                var litFecha = System.Text.RegularExpressions.Regex.Match(html, @">([A-Z][a-z]{3,9} \d{2} [A-Z][a-z]{2}-\d{4} \d{2}:\d{2}:\d{2})<");
                // Captures the digits, commas and optional decimals after a "$" that follows a
                // span whose class contains "-label-bold"; the captured text keeps its thousands
                // commas.
                var litMonto = System.Text.RegularExpressions.Regex.Match(html, @"span class=.*-label-bold.*?\$([\d,]+\.?\d*)");
                var tag = "";
                // Tag precedence is Cancelado, then Vigente, then No Encontrado, so a page
                // containing both Cancelado and Vigente is tagged [CANCELADO]. With none of the
                // three, the tag stays empty.
                if (marcadores.Contains("Cancelado")) tag = " [CANCELADO]";
                else if (marcadores.Contains("Vigente")) tag = " [VIGENTE]";
                else if (marcadores.Contains("No Encontrado")) tag = " [NO ENCONTRADO EN SAT]";

                var sb = new System.Text.StringBuilder();
                // Only the first RFC-shaped match in the page (three or four letters, six digits,
                // three alphanumerics) is reported as Contraparte, and that match may belong to
                // either party.
                if (hasRfc.Success) sb.Append($"Contraparte: {hasRfc.Value} | ");
                if (litFecha.Success) sb.Append($"Fecha: {litFecha.Groups[1].Value} | ");
                if (litMonto.Success) sb.Append($"Monto: ${litMonto.Groups[1].Value} | ");
                // Markers are appended last, comma-separated, after the optional fields, which are
                // separated by pipes.
                sb.Append(string.Join(", ", marcadores.Distinct()));
                resultado = $"SAT confirma UUID {uuid}{tag}";
                // Worked shape: with an RFC, a date and the markers Vigente and Ingreso, the text
                // reads "SAT confirma UUID X [VIGENTE] — Contraparte: … | Fecha: … | Vigente,
                // Ingreso". TrimEnd strips only trailing spaces and commas.
                if (sb.Length > 0) resultado += " — " + sb.ToString().TrimEnd(' ', ',');
            }

            // Cachear (éxito y negativo, excepto WAF que no es confiable aún)
            if (!waf)
                _satCache[uuid] = (resultado, DateTime.UtcNow);
            else
                _logger.LogWarning("BuscarXmlSat: WAF bloqueó consulta para UUID {Uuid}, no se cachea", uuid);

            // Both the usable and the unusable outcome return success=true; only the exceptions
            // below give success=false.
            return Ok(new { success = true, message = resultado });
        }
        catch (Exception ex)
        {
            // Transport errors and timeouts are logged as warnings and reported with status 200.
            // Nothing is cached and the cookie string is kept.
            _logger.LogWarning(ex, "BuscarXmlSat: error consultando SAT para UUID {Uuid}", uuid);
            return Ok(new { success = false, message = $"Error consultando SAT: {ex.Message}" });
        }
        finally
        {
            // Runs on every exit after WaitAsync, including the early return for an unusable
            // answer.
            _satSem.Release();
        }
    }

    // =======================================================================
    // =============  Gate de asignación: UUID relacionado como SAT  =========
    // =======================================================================
    //
    // Cada vez que se intenta asignar un CFDI a un documento (asignar, asignar-en-lote,
    // asignar-gasto, asignar-gasto-en-lote, marcar-pago), el conjunto de UUIDs a relacionar
    // se valida contra el verificador público oficial del SAT vía <see cref="SatPublicClient"/>.
    // Se mapea cada UUID a la misma forma que devolvía la consulta anterior a facturaelectronica.sat.gob.mx
    // (cancellationStatus / status / transactionType / total / issueDate / receiverId).
    // Los UUIDs que SAT no encuentra o donde la contraparte del comprobante no es la empresa
    // se rechazan con un mensaje que incluye el código SAT y la descripción oficial.

    private static readonly System.Text.Json.JsonSerializerOptions _jsonOpts = new()
    {
        PropertyNameCaseInsensitive = true
    };

    /// <summary>Proxy del verificador público del SAT: consulta el estatus fiscal de un UUID.</summary>
    [HttpGet("cfdi/{uuid}/detalle")]
    public async Task<IActionResult> ObtenerCfdiDetalle(string uuid)
    {
        // Only a blank route value gets a 400; every other outcome, including a malformed UUID, is
        // a 200 carrying a success flag.
        if (string.IsNullOrWhiteSpace(uuid)) return BadRequest(new { message = "Falta UUID." });

        uuid = uuid.Trim().ToUpperInvariant();
        // A value that does not parse as a GUID is rejected before a semaphore permit is taken or
        // SAT is contacted.
        if (!Guid.TryParse(uuid, out _)) return Ok(new { success = false, message = "UUID inválido." });

        // Takes one of the three shared permits. Unlike BuscarXmlSat there is no result cache
        // here, so every call reaches SAT.
        await _satSem.WaitAsync();
        try
        {
            _logger.LogInformation("ObtenerCfdiDetalle: consultando SAT para UUID {Uuid}", uuid);

            var sat = new SatPublicClient();
            // Each request builds its own SatPublicClient and awaits one ConsultarAsync call for
            // the normalized UUID.
            var result = await sat.ConsultarAsync(uuid);

            // A null result is reported as success=false with a fixed text, while an exception
            // carries its own message.
            if (result is null)
                return Ok(new { success = false, message = "SAT no respondió o retornó vacío." });

            // Mapear de vuelta a la misma forma que devolvía facturaelectronica.sat.gob.mx
            object mapped = new
            {
                uuid,
                estatus = result.CfdiStatus,
                codigoEstatus = $"S - {result.CfdiStatus?.Replace("ó", "o")}",
                esCancelable = result.ValidationStatus == "Vigente",
                estatusCancelacion = result.IsCancelled ? "Cancelado" : "",
                transactionType = result.Efecto ?? "",
                emisorRfc = result.IssuerRfc,
                emisorNombre = result.IssuerName,
                receptorRfc = result.ReceiverRfc,
                receptorNombre = result.ReceiverName,
                total = result.Total,
                subTotal = result.SubTotal,
                iva = ComputeIva(result),
                issueDate = result.IssueDate,
                certificationDate = result.CertificationDate,
                pacCertifyDate = result.CertificationDate,
                status = result.CfdiStatus,
                cancellationStatus = result.CancellationStatus,
                isCancelled = result.IsCancelled,
                isVigente = result.IsVigente
            };
            // parsed holds the mapped shape and satStatus the untouched result; raw is always
            // null. In parsed, codigoEstatus is "S - " plus CfdiStatus with each "ó" replaced by
            // "o". esCancelable is true only when ValidationStatus is exactly "Vigente"
            // (case-sensitive), and iva comes from ComputeIva.
            return Ok(new
            {
                success = true,
                raw = (object?)null,
                parsed = mapped,
                satStatus = result
            });
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "ObtenerCfdiDetalle: falló para UUID {Uuid}", uuid);
            // Errors are answered with 200 and success=false, the same shape as the null-result
            // case.
            return Ok(new { success = false, message = $"Error consultando SAT: {ex.Message}" });
        }
        finally
        {
            // Returned in finally so that early returns and exceptions both free the permit.
            _satSem.Release();
        }
    }

    // =======================================================================
    // =============  helpers FZ leyeron /api/Comprobantes/EstatusCfdi  ========
    // =======================================================================

    /// <summary>Consulta el estatus fiscal del CFDI en el verificador público del SAT vía SatPublicClient.</summary>
    private Task<object?> ConsultarEstatusCfdiSatRawAsync(string uuid) => ConsultarEstatusCfdiSatHttpAsync(uuid);

    /// <summary>
    /// Implementación HTTP pura: pide al verificador oficial del SAT el estatus del UUID
    /// y lo devuelve en el mismo shape que producía la consulta a facturaelectronica.sat.gob.mx,
    /// para no romper la lógica que aún reads `cancellationStatus`/`status`/`transactionType`/etc.
    /// Devuelve null ante error de transporte.
    /// </summary>
    private async Task<object?> ConsultarEstatusCfdiSatHttpAsync(string uuid)
    {
        // Blank or non-GUID input returns null without contacting SAT, and callers treat null the
        // same as SAT not answering.
        if (string.IsNullOrWhiteSpace(uuid)) return null;

        uuid = uuid.Trim().ToUpperInvariant();
        if (!Guid.TryParse(uuid, out _)) return null;

        // This path does not take _satSem, so the assignment gates run outside the three-call
        // limit of the public endpoints.
        var sat = new SatPublicClient();

        SatConsultaResult? result = null;
        try
        {
            result = await sat.ConsultarAsync(uuid);
        }
        catch (Exception ex)
        {
            // Exceptions are logged and turned into null, so callers never receive the transport
            // error text from here.
            _logger.LogError(ex, "ConsultarEstatusCfdiSatHttp: falló consulta SAT para UUID {Uuid}", uuid);
            return null;
        }

        if (result is null)
        {
            // A null from SAT is also reduced to null, so callers cannot tell it apart from an
            // exception.
            _logger.LogWarning("ConsultarEstatusCfdiSatHttp: SAT devolvió null para UUID {Uuid}", uuid);
            return null;
        }

        // Logs the fields the gates decide on, for tracing a rejection back to what SAT returned.
        _logger.LogInformation(
            "ConsultarEstatusCfdiSatHttp UUID {Uuid} → Status={Status}, Cancelled={Cancelled}, Estado={Estado}",
            uuid, result.CfdiStatus, result.IsCancelled, result.CancellationStatus);

        // Anonymous object whose member names become the JSON names when callers serialize it.
        // satStatus is the raw SatConsultaResult, and parsed is a flat copy where iva is always 0,
        // unlike ObtenerCfdiDetalle. Members written as result.X keep the name X, for example
        // CfdiStatus and IsCancelled.
        return new
        {
            success = true,
            raw = (object?)null,
            parsed = new
            {
                uuid,
                result.CfdiStatus,
                codigoEstatus = $"S - {result.CfdiStatus?.Replace("ó", "o")}",
                esCancelable = result.ValidationStatus == "Vigente",
                estatusCancelacion = result.IsCancelled ? "Cancelado" : "",
                transactionType = result.Efecto ?? "",
                emisorRfc = result.IssuerRfc,
                emisorNombre = result.IssuerName,
                receptorRfc = result.ReceiverRfc,
                receptorNombre = result.ReceiverName,
                total = result.Total,
                subTotal = result.SubTotal,
                iva = 0f,
                issueDate = result.IssueDate,
                certificationDate = result.CertificationDate,
                pacCertifyDate = result.CertificationDate,
                status = result.CfdiStatus,
                cancellationStatus = result.CancellationStatus,
                result.IsCancelled,
                result.IsVigente
            },
            satStatus = result
        };
    }

    /// <summary>
    /// Valida varios UUIDs contra el verificador público del SAT y arma un resumen apto para rechazar
    /// la asignación cuando SAT marca "No encontrado", rechaza el UUID directamente,
    /// o cuando la contraparte del CFDI no es la empresa (ni emisor ni receptor).
    /// Usa <see cref="ConsultarEstatusCfdiSatHttpAsync"/>.
    /// </summary>
    /// <param name="uuids">UUIDs a validar. Se normalizan a uppercase.</param>
    /// <param name="rfcEmpresaEsperada">RFC de la empresa contribuyente (Global.Constantes.RfcContribuyente).</param>
    /// <returns>
    /// (ok=true, mensajeError=null) si todos los UUIDs están vigentes y la empresa es parte,
    /// o (ok=false, mensajeError=...) con detalle de cada problema encontrado.
    /// </returns>
    private async Task<(bool ok, string? mensajeError, List<string> problemas)> ValidarUuidsRelacionadosSatAsync(
        IEnumerable<string> uuids, string? rfcEmpresaEsperada, bool bloquearCancelados = false)
    {
        var problemas = new List<string>();
        // Blank entries are dropped and the rest are trimmed, upper-cased and de-duplicated, so "
        // abc" and "ABC" produce one SAT query.
        var uuidsNorm = uuids
            .Where(u => !string.IsNullOrWhiteSpace(u))
            .Select(u => u.Trim().ToUpperInvariant())
            .Distinct()
            .ToList();

        // UUIDs are checked one at a time, in input order. Each problem adds one line and skips
        // the remaining checks for that UUID.
        foreach (var uuid in uuidsNorm)
        {
            try
            {
                var rawObj = await ConsultarEstatusCfdiSatRawAsync(uuid);
                if (rawObj is null)
                {
                    // No answer from SAT is one problem for this UUID; the loop goes on with the
                    // next one.
                    problemas.Add($"{uuid}: SAT no respondió (verificador del SAT caído o UUID inválido).");
                    continue;
                }

                // El helper FZ devuelve serializado en el shape { success, raw, parsed: { cancellationStatus, status, transactionType, total, issueDate, receiverId, ... } }.
                // Deserializamos solo los campos que necesitamos del campo "parsed" del helper.
                var jsonDoc = System.Text.Json.JsonDocument.Parse(System.Text.Json.JsonSerializer.Serialize(rawObj));
                // The anonymous result is serialized and parsed back so its members can be read by
                // name as JSON. Both the camel-case and Pascal-case spellings of satStatus are
                // tried.
                System.Text.Json.JsonElement satStatus;
                if (!jsonDoc.RootElement.TryGetProperty("satStatus", out satStatus)
                    && !jsonDoc.RootElement.TryGetProperty("SatStatus", out satStatus))
                {
                    // A result without a satStatus member gets the same message as no answer at
                    // all.
                    problemas.Add($"{uuid}: SAT no respondió (verificador del SAT caído o UUID inválido).");
                    continue;
                }

                // TryGetProperty matches names exactly, and a property that is missing leaves the
                // variable null.
                string? status = satStatus.TryGetProperty("CfdiStatus", out var sStatus) ? sStatus.GetString() : null;
                string? cancellationStatus = satStatus.TryGetProperty("CancellationStatus", out var sCan) ? sCan.GetString() : null;
                string? transactionType = satStatus.TryGetProperty("transactionType", out var sTrans) ? sTrans.GetString() : null;
                string? receiverId = satStatus.TryGetProperty("ReceiverRfc", out var sRec) ? sRec.GetString() : null;
                string? issuerId = satStatus.TryGetProperty("IssuerRfc", out var sIss) ? sIss.GetString() : null;

                // SAT reporta cuando:
                // - El CFDI no fue encontrado (campo "No Encontrado" en status o cancellationStatus).
                // - El UUID coincide con un CFDI cancelado (status = Cancelado).
                // - El CFDI está vigente.
                bool cancelado   = string.Equals(status, "Cancelado", StringComparison.OrdinalIgnoreCase);
                // Not found when either status field equals "No Encontrado"; cancelado when status
                // equals "Cancelado"; vigente only when cancellationStatus equals "Vigente". When
                // both fields are null, the UUID counts as found, not cancelled and not vigente,
                // so it is rejected as not vigente further down.
                bool encontrado  = !string.Equals(cancellationStatus, "No Encontrado", StringComparison.OrdinalIgnoreCase)
                                   && !string.Equals(status, "No Encontrado", StringComparison.OrdinalIgnoreCase);
                bool vigente     = string.Equals(cancellationStatus, "Vigente", StringComparison.OrdinalIgnoreCase);

                if (!encontrado)
                {
                    // Not found is checked first, so a UUID that is both not found and cancelled
                    // is reported only as not found.
                    problemas.Add($"{uuid}: SAT indica 'No Encontrado' — el UUID no está registrado (o no fue timbrado por SAT).");
                    continue;
                }
                // Cancelled CFDIs are rejected only when bloquearCancelados is true. With the
                // default false, a cancelled CFDI skips the vigente check below, which requires
                // !cancelado, and goes on to the party test.
                if (cancelado && bloquearCancelados)
                {
                    // Solo bloqueamos cancelados si el caller lo pide (ej: ligar un comprobante que ya no existe)
                    var motivo = satStatus.TryGetProperty("cancellationReason", out var sMot) ? sMot.GetString() : "";
                    // The date comes from cancellationDate, or reads "fecha desconocida" when that
                    // property is missing; the reason is appended only when it is non-empty.
                    problemas.Add($"{uuid}: CFDI cancelado desde {(satStatus.TryGetProperty("cancellationDate", out var sCanDate) ? sCanDate.GetString() : "fecha desconocida")}" + (string.IsNullOrEmpty(motivo) ? "" : $" (motivo: {motivo})") + ".");
                    continue;
                }
                if (!vigente && !cancelado)
                {
                    // Reached for anything found, not cancelled and not "Vigente". The reported
                    // state is the raw cancellationStatus, which may be empty.
                    problemas.Add($"{uuid}: CFDI no está vigente según SAT (estado: '{cancellationStatus}').");
                    continue;
                }

                // Validar que la empresa es emisor o receptor del CFDI
                if (!string.IsNullOrWhiteSpace(rfcEmpresaEsperada))
                {
                    // ReceiverId y IssuerId pueden venir "RFC - NOMBRE" o "RFC, NOMBRE" o solo RFC
                    var rfcReceptor = (receiverId ?? "").Trim().ToUpperInvariant();
                    // The party test is skipped entirely when rfcEmpresaEsperada is blank.
                    // Otherwise it uses Contains rather than equality, because an id may carry the
                    // name after the RFC: an id of "RFC - NOMBRE" still contains the bare RFC.
                    var rfcEmisor = (issuerId ?? "").Trim().ToUpperInvariant();
                    var esRecep = rfcReceptor.Contains(rfcEmpresaEsperada, StringComparison.OrdinalIgnoreCase);
                    var esEmisor = rfcEmisor.Contains(rfcEmpresaEsperada, StringComparison.OrdinalIgnoreCase);
                    if (!esRecep && !esEmisor)
                    {
                        // Lists both trimmed, upper-cased ids, so the message shows exactly what
                        // was compared.
                        problemas.Add($"{uuid}: el RFC {rfcEmpresaEsperada} no aparece como emisor ni receptor en el CFDI (emisor={rfcEmisor}, receptor={rfcReceptor}).");
                        continue;
                    }
                }
            }
            catch (Exception ex)
            {
                // An error on one UUID is recorded and the loop continues, so one failure does not
                // hide problems with the others.
                problemas.Add($"{uuid}: error consultando SAT ({ex.Message}).");
                _logger.LogWarning(ex, "ValidarUuidsRelacionadosSatAsync: error consultando UUID {Uuid}", uuid);
            }
        }

        // No problems means ok=true, a null message and an empty list.
        if (problemas.Count == 0)
            return (true, null, problemas);

        // All problems are joined under one header with one "- " bullet per line; two bad UUIDs
        // give the header plus two lines.
        var msg = "No se pudo asignar por consistencia con el SAT:\n- " + string.Join("\n- ", problemas);
        return (false, msg, problemas);
    }

    /// <summary>
    /// Extrae el monto de Tax Base IVA de tipo "IVA" (impuesto 002) del objeto que devolvió FZ.
    /// El campo "parsed.taxBaseIVA" lo llena <see cref="ParsearXmlSat"/> a partir del atributo
    /// <c>Importe</c> del primer <c>&lt;Traslado Impuesto="002"&gt;</c>, que es justo el Tax Base IVA del CFDI.
    /// </summary>
    private static decimal ComputeIva(SatConsultaResult result)
    {
        // Prefers TaxBaseIVA when positive, then IvaSobretasa when positive, otherwise 0. For
        // example, TaxBaseIVA null and IvaSobretasa 16.00 returns 16.00, and a zero TaxBaseIVA is
        // passed over the same way.
        if (result.TaxBaseIVA.HasValue && result.TaxBaseIVA.Value > 0)
            return result.TaxBaseIVA.Value;

        if (result.IvaSobretasa.HasValue && result.IvaSobretasa.Value > 0)
            return result.IvaSobretasa.Value;

        return 0m;
    }

    // =======================================================================
    // =============  Gate SAT compartido de asignación (UUID del CFDI)  =====
    // =======================================================================
    //
    // Cada vez que se asigna un CFDI a un documento (asignar, asignar-en-lote, asignar-gasto,
    // asignar-gasto-en-lote, marcar-pago), el UUID se consulta en el verificador oficial del SAT
    // vía <see cref="SatPublicClient"/>. Se rechazan las asignaciones si SAT responde "No encontrado",
    // el comprobante está cancelado, o la empresa no aparece como emisor ni receptor.

    /// <summary>
    /// Valida que el CFDI exista, esté timbrado, vigente y que la empresa contribuyente sea parte (emisor o receptor).
    /// Devuelve null si todo OK, o un string con el motivo si hay problema.
    /// </summary>
    private async Task<string?> GetSatCfdiStatusForAssignmentAsync(SqlConnection db, string uuid)
    {
        // A blank UUID always yields a message, never null, so callers that want such CFDIs to
        // pass must drop blank UUIDs first, as ValidarSatAntesAsignarAsync and
        // ValidarUuidsRelacionadosAsync do.
        if (string.IsNullOrWhiteSpace(uuid))
            return "El CFDI no tiene UUID fiscal registrado; no se puede validar con el SAT.";

        uuid = uuid.Trim().ToUpperInvariant();

        object? raw;
        try
        {
            // ConsultarEstatusCfdiSatRawAsync already turns its own failures into null; this catch
            // covers anything it still throws and reports the exception text.
            raw = await ConsultarEstatusCfdiSatRawAsync(uuid);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "GetSatCfdiStatusForAssignmentAsync: falló consulta SAT para UUID {Uuid}", uuid);
            return "No se pudo consultar el estatus del CFDI en el SAT: " + ex.Message;
        }

        // Null means SAT gave nothing usable, whether the UUID was malformed or the query failed.
        if (raw is null)
            return "El SAT no devolvió información sobre este CFDI (UUID inválido o SAT caído).";

        // raw es ANON { success, raw, parsed: { cancellationStatus, ..., transactionType, total, ... }, satStatus: { ... } }
        var jsonDoc = System.Text.Json.JsonDocument.Parse(System.Text.Json.JsonSerializer.Serialize(raw));
        // Same serialize-and-reparse step as ValidarUuidsRelacionadosSatAsync, trying both
        // spellings of satStatus.
        if (!jsonDoc.RootElement.TryGetProperty("satStatus", out var satStatus)
            && !jsonDoc.RootElement.TryGetProperty("SatStatus", out satStatus))
            return "El SAT no pudo confirmar el estatus del CFDI.";

        string? status = satStatus.TryGetProperty("CfdiStatus", out var sStatus) ? sStatus.GetString() : null;
        string? cancellationStatus = satStatus.TryGetProperty("CancellationStatus", out var sCan) ? sCan.GetString() : null;
        string? receiverId = satStatus.TryGetProperty("ReceiverRfc", out var sRec) ? sRec.GetString() : null;
        string? issuerId = satStatus.TryGetProperty("IssuerRfc", out var sIss) ? sIss.GetString() : null;

        // Checks run in this order: not found, cancelled, not vigente, then party. The first one
        // that fails gives the only message returned.
        if (string.Equals(cancellationStatus, "No Encontrado", StringComparison.OrdinalIgnoreCase)
            || string.Equals(status, "No Encontrado", StringComparison.OrdinalIgnoreCase))
        {
            return $"El SAT indica que el CFDI {uuid} no fue encontrado — no es un comprobante timbrado válido.";
        }
        if (string.Equals(status, "Cancelado", StringComparison.OrdinalIgnoreCase))
        {
            // Unlike ValidarUuidsRelacionadosSatAsync, a cancelled CFDI is always rejected here,
            // with the reason appended when SAT supplies one.
            var motivo = satStatus.TryGetProperty("cancellationReason", out var sMot) ? sMot.GetString() : "";
            return $"El CFDI {uuid} está cancelado ante el SAT" + (string.IsNullOrEmpty(motivo) ? "." : $" (motivo: {motivo}).");
        }
        bool vigente = string.Equals(cancellationStatus, "Vigente", StringComparison.OrdinalIgnoreCase);
        // Anything other than exactly "Vigente" in cancellationStatus, a null included, stops
        // here.
        if (!vigente)
            return $"El CFDI {uuid} no está vigente ante el SAT (estado: '{cancellationStatus}').";

        // The company RFC is looked up only after the status checks pass. When it comes back
        // blank, the party check is skipped and the CFDI passes.
        var rfcEmpresa = await ObtenerRfcContribuyenteAsync(db);
        if (!string.IsNullOrWhiteSpace(rfcEmpresa))
        {
            // Upper-cased but not trimmed before the substring test; the comparison itself ignores
            // case.
            var rz = (receiverId ?? "").ToUpperInvariant();
            var ie = (issuerId ?? "").ToUpperInvariant();
            bool esRecep = rz.Contains(rfcEmpresa, StringComparison.OrdinalIgnoreCase);
            bool esEmisor = ie.Contains(rfcEmpresa, StringComparison.OrdinalIgnoreCase);
            if (!esRecep && !esEmisor)
                return $"El CFDI {uuid} no incluye a {rfcEmpresa} como emisor ni receptor (emisor={ie}, receptor={rz}).";
        }

        // Null is the only success signal callers look for.
        return null; // OK
    }

    /// <summary>
    /// Valida varios UUIDs contra el SAT. Devuelve el primer problema encontrado (o null si todos pasan)
    /// + lista acumulada de problemas.
    /// </summary>
    private async Task<(string? problemaPrimario, List<string> problemas)> ValidarUuidsRelacionadosAsync(SqlConnection db, IEnumerable<string> uuids)
    {
        var problemas = new List<string>();
        // Same normalization as ValidarUuidsRelacionadosSatAsync: blanks dropped, then trimmed,
        // upper-cased and de-duplicated.
        var uuidsNorm = uuids
            .Where(u => !string.IsNullOrWhiteSpace(u))
            .Select(u => u.Trim().ToUpperInvariant())
            .Distinct()
            .ToList();

        // Runs GetSatCfdiStatusForAssignmentAsync sequentially for every UUID and collects each
        // message prefixed with its UUID, instead of stopping at the first problem.
        foreach (var uuid in uuidsNorm)
        {
            var motivo = await GetSatCfdiStatusForAssignmentAsync(db, uuid);
            if (motivo is not null)
                problemas.Add($"{uuid}: {motivo}");
        }

        // problemaPrimario is the newline-joined text of every problem, not only the first one;
        // null means every UUID passed.
        if (problemas.Count == 0) return (null, problemas);
        return (string.Join("\n", problemas), problemas);
    }

    /// <summary>
    /// Checks a single-part (PUE) assignment: the CFDI's UUID must equal the UUID referenced by the
    /// target document. Returns null on a match, or when the document says it has no prior invoice;
    /// otherwise returns a message. It opens its own connection, separate from the caller's.
    /// </summary>
    private async Task<string?> ValidarPueRef1ContraEsperadoAsync(long cfdiId, long documentoId, string tipoDoc)
    {
        // The LEFT JOIN keeps the CFDI row when no orden_compra has that id, which leaves the
        // reference NULL. The reference is PPD_RefFactura, or Observaciones when PPD_RefFactura is
        // blank after trimming. The join always targets orden_compra, whatever tipoDoc says.
        const string sql = @"
            SELECT c.UuidFiscal, c.FacturaPdfRuta,
                   ISNULL(NULLIF(RTRIM(LTRIM(d.PPD_RefFactura)),''), d.Observaciones) AS PPD_RefFactura
            FROM CE_OC.proveedor_cfdi c
            LEFT JOIN CE_OC.orden_compra d ON d.Id = @docId
            WHERE c.Id = @cfdiId;";

        using var db = await _conexiones.GetConnectionAsync(User);
        var row = await db.QuerySingleOrDefaultAsync(sql, new { cfdiId, docId = documentoId });
        // Only a missing CFDI row gives this message; a missing document alone does not, because
        // of the LEFT JOIN.
        if (row is null) return "No se encontró el CFDI o el documento para validar PUE.";

        // Trimmed so that stray spaces do not break the equality test below.
        string uuidCfdi = ((string?)row.UuidFiscal ?? "").Trim();
        // The expected UUID comes first from the CFDI's PDF path and, when nothing is found there,
        // from the document's reference text.
        string uuidEsperado = ExtraerUuidDesdeRuta((string?)row.FacturaPdfRuta);
        if (string.IsNullOrWhiteSpace(uuidEsperado))
            uuidEsperado = ExtraerUuidDesdeOrigen((string?)row.PPD_RefFactura);

        if (string.IsNullOrWhiteSpace(uuidEsperado))
        {
            // PUE al 100 sin UUID de factura asociada: permitido cuando el documento declara expresamente que no hay factura previa.
            var obsDoc = ((string?)row.PPD_RefFactura ?? "").Trim();
            // Without an expected UUID, the assignment passes only when the reference contains
            // "sin factura previa" in any case: "Pago directo, SIN FACTURA PREVIA" passes, and an
            // empty reference is rejected.
            if (obsDoc.Contains("sin factura previa", StringComparison.OrdinalIgnoreCase))
                return null;
            // The message shows tipoDoc followed directly by the document id.
            return $"El documento no tiene UUID de factura asociada (referencia {tipoDoc}{documentoId}) para validar PUE.";
        }
        if (string.IsNullOrWhiteSpace(uuidCfdi))
            return "El CFDI no tiene UUID fiscal para validar PUE.";

        // Case-insensitive but otherwise exact: the CFDI UUID is trimmed, and the expected value
        // is whatever the extractor returned.
        if (!string.Equals(uuidCfdi, uuidEsperado, StringComparison.OrdinalIgnoreCase))
        {
            return $"PUE al 100 debe venir amarrado exactamente a la referencia externa: UUID esperado {uuidEsperado}. Copiá el UUID desde el documento y pegalo en la asignación.";
        }

        return null;
    }

    /// <summary>
    /// Gate SAT aplicado a todos los endpoints de asignación de CFDI:
    /// asignar, asignar-en-lote, asignar-gasto, asignar-gasto-en-lote y marcar-pago.
    /// Devuelve (true, null) si todos los UUIDs están vigentes en SAT y la empresa contribuyente
    /// aparece como emisor o receptor; (false, mensaje) con el detalle si hay problema.
    /// </summary>
    private async Task<(bool ok, string? error)> ValidarSatAntesAsignarAsync(
        IEnumerable<long> cfdiIds, long? docCfdiId, bool esPago)
    {
        // One connection serves the UUID lookups, the parts lookup and the SAT checks;
        // ValidarPueRef1ContraEsperadoAsync opens another.
        await using var db = await _conexiones.GetConnectionAsync(User);

        var uuids = new List<string>();
        foreach (var id in cfdiIds)
        {
            // Non-positive ids are skipped. Each remaining id costs one query, and an id with no
            // row or a blank UUID adds nothing.
            if (id <= 0) continue;
            var u = await db.ExecuteScalarAsync<string?>("SELECT TOP 1 UuidFiscal FROM CE_OC.proveedor_cfdi WHERE Id = @id", new { id });
            if (!string.IsNullOrWhiteSpace(u)) uuids.Add(u.Trim().ToUpperInvariant());
        }
        // When none of the CFDIs has a UUID, the gate passes without contacting SAT.
        if (uuids.Count == 0) return (true, null); // No hay UUIDs que validar (puede pasar en flujos sin timbrar)

        long docIdToLookup = docCfdiId ?? 0;
        // The PUE reference check applies only when a positive document CFDI id is given.
        if (docIdToLookup > 0)
        {
            // MaxPartsPerUuid defaults to 1 when NULL, and the whole result to 1 when no document
            // link row exists, so a CFDI with no links is treated as single-part.
            var maxParciales = await db.ExecuteScalarAsync<int?>(@"
                SELECT ISNULL(c.MaxPartsPerUuid,1) FROM CE_OC.proveedor_cfdi_documento cd
                JOIN CE_OC.proveedor_cfdi c WITH(NOLOCK) ON c.Id = cd.ProveedorCfdiId
                WHERE cd.ProveedorCfdiId = @docIdToLookup", new { docIdToLookup }) ?? 1;
            if (!esPago && maxParciales <= 1)
            {
                // For non-payment, single-part CFDIs, the first positive cfdi id is matched
                // against the document reference before any SAT call. The nameof expression passes
                // the literal text "docCfdiId" as tipoDoc.
                var pueRefErr = await ValidarPueRef1ContraEsperadoAsync(cfdiIds.FirstOrDefault(x => x > 0), docIdToLookup, nameof(docCfdiId));
                // A failed reference check returns at once, so SAT is not queried.
                if (pueRefErr is not null) return (false, pueRefErr);
            }
        }

        // The SAT checks run last, over every collected UUID, and their combined text becomes the
        // error.
        var (problemaPrimario, problemas) = await ValidarUuidsRelacionadosAsync(db, uuids);
        if (problemaPrimario is not null)
            return (false, problemaPrimario);

        return (true, null);
    }

    /// <summary>
    /// Valida el XML de un CFDI antes de ligarlo a un documento: lectura del XML, UUID, tipo de comprobante,
    /// moneda, receptor, emisor, total esperado (o facturas relacionadas si es complemento de pago),
    /// uso previo del UUID y, opcionalmente, vigencia ante el SAT.
    /// Devuelve null si todo OK, o el motivo del rechazo.
    /// </summary>
    private async Task<string?> ValidarXmlCfdiAsync(
        SqlConnection db, string xml, string tipoEsperado, bool esPago, long provId,
        IReadOnlyCollection<long> facturaIds, decimal? totalEsperado,
        long docPropio, long finOpPropio, bool consultarSat)
    {
        CfdiParseado cfdi;
        try
        {
            // Any parse exception is logged and reduced to a fixed message; the exception text is
            // not returned.
            cfdi = ParseCfdi(xml);
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "ValidarXmlCfdi: no se pudo leer el XML del CFDI");
            return "El XML no es un CFDI válido.";
        }

        // The UUID must parse as a GUID; the null-forgiving dereference on the next line depends
        // on this check.
        if (!Guid.TryParse((cfdi.Uuid ?? "").Trim(), out _))
            return "El CFDI no tiene un UUID fiscal válido.";

        var uuid = cfdi.Uuid!.Trim().ToUpperInvariant();

        // The type must equal tipoEsperado exactly. In the message, "E" is described as nota de
        // crédito and any other expected type as factura.
        if (cfdi.TipoComprobante != tipoEsperado)
        {
            return esPago
                ? "El CFDI es de tipo " + cfdi.TipoComprobante + "; se esperaba un complemento de pago."
                : $"El CFDI es de tipo {cfdi.TipoComprobante}; se esperaba tipo {tipoEsperado} ({(tipoEsperado == "E" ? "nota de crédito" : "factura")}).";
        }

        if (!esPago)
        {
            // The MXN currency check applies only to CFDIs that are not payment complements.
            var errMoneda = ValidarMonedaMxn(cfdi);
            if (errMoneda != null) return errMoneda;
        }

        // Receiver, then emitter; the first error wins. The label passed for the emitter check
        // depends on esPago.
        var err = await ValidarReceptorEmpresa(cfdi);
        if (err != null) return err;

        err = await ValidarEmisorProveedor(db, cfdi, provId, esPago ? "complemento de pago" : "factura");
        if (err != null) return err;

        if (esPago)
        {
            var doc = CargarXmlSeguro(xml);
            // Collects IdDocumento from every DoctoRelacionado element at any depth, matched by
            // local name so any namespace prefix is accepted. Values are trimmed and upper-cased,
            // blanks are dropped and duplicates removed.
            var uuidsRelacionados = (doc.Root?.Descendants() ?? Enumerable.Empty<XElement>())
                .Where(x => x.Name.LocalName == "DoctoRelacionado")
                .Select(x => ((string?)x.Attribute("IdDocumento") ?? "").Trim().ToUpperInvariant())
                .Where(s => s.Length > 0)
                .Distinct()
                .ToList();
            if (uuidsRelacionados.Count == 0)
                return "El complemento de pago no relaciona ninguna factura.";

            var ids = facturaIds.Where(i => i > 0).Distinct().ToList();
            // With no positive invoice ids the set is empty, so every related UUID counts as
            // foreign and the complement is rejected.
            var uuidsFact = ids.Count == 0 ? new HashSet<string>() : await ObtenerUuidsFacturasAsync(db, ids);
            var ajenos = uuidsRelacionados.Where(u => !uuidsFact.Contains(u)).ToList();
            // Every related UUID must belong to one of the selected invoices; selected invoices
            // that the complement does not mention are allowed. At most three are listed, then an
            // ellipsis: five foreign UUIDs show three followed by "…".
            if (ajenos.Count > 0)
                return "El complemento de pago relaciona facturas que no están seleccionadas: "
                    + string.Join(", ", ajenos.Take(3)) + (ajenos.Count > 3 ? "…" : "") + ".";
        }
        else if (totalEsperado.HasValue)
        {
            var diferencia = Math.Abs(cfdi.Total - totalEsperado.Value);
            // Tolerance of 0.05 on the absolute difference. An expected 1160.00 accepts totals
            // from 1159.95 to 1160.05, and 1160.06 is rejected with difference 0.06.
            if (diferencia > 0.05m)
                return $"El total del CFDI ({cfdi.Total:N2}) no coincide con el esperado ({totalEsperado.Value:N2}); diferencia {diferencia:N2}.";
        }

        // Any other use of the UUID, counted with docPropio and finOpPropio excluded, blocks the
        // link. It runs after the content checks, so only otherwise valid XML reaches it.
        if (await ContarUsosUuidAsync(db, uuid, docPropio, finOpPropio) > 0)
            return "El UUID " + uuid + " ya está ligado a otro documento.";

        if (consultarSat)
        {
            // The SAT check is optional and last, so no SAT call is made for XML that already
            // failed a local check.
            err = await ValidarSatVigente(cfdi, true);
            if (err != null) return err;
        }

        // Null is the only success value; every rejection is a message string.
        return null;
    }

    // =========================================================
    // ============= OCs VIGENTES PARA ASIGNAR ==================
    // =========================================================

    /// <summary>
    /// Lista OCs/Servicios (no cancelados) para asignar un CFDI.
    /// Columnas reales en SDK/REST:
    /// - orden_compra.Folio (no existe Consecu)
    /// - orden_compra.Estatus (VARCHAR numérico: '0'=Pendiente, '1'=Proceso, '2'=Pagada, '3'=Cancelada, '4'=Facturada)
    /// - orden_compra.FechaFactura (no existe FechaOrden)
    /// </summary>
    [HttpGet("ordenes-vigentes")]
    public async Task<IActionResult> OrdenesVigentes([FromQuery] long? proveedorId)
    {
        EnlaceComercialPro.Services.SqlIdentityHelper.EnsureSecurityContextSelfHeal(HttpContext, _logger, "OrdenesVigentes");
        try
        {
            await using var db = await _conexiones.GetConnectionAsync(User);
            
            // Merges operating expenses (GV) and purchase orders (OC) into one shape. GV rows
            // derive a code: Condicion 1 or Estatus 1 gives "2", Condicion 3 or Estatus 2 gives
            // "4", Estatus 3 gives "3", otherwise empty. For example, Estatus 2 gives "4" and the
            // row is dropped. The outer WHERE removes "3" and "4" but keeps NULL or empty codes.
            // TieneMercanciaMetadata is 1 when quantity or weight is non-zero or the unit is
            // non-blank.
            const string porProveedor = @"
                SELECT TOP 200 n.Id,
                    n.Origen,
                    n.FolioMostrar,
                    n.FechaFactura,
                    n.Proveedor,
                    n.EsGV,
                    n.EsOC,
                    n.PropietarioCFDI,
                    n.TieneMercanciaMetadata,
                    n.MercanciaCantidad,
                    n.MercanciaUnidad,
                    n.MercanciaPeso,
                    n.ProductoBase
                FROM (
                    SELECT gv.Id,
                           'GV' AS Origen,
                           ISNULL(gv.NoDocumento, ltrim(cast(gv.Folio as varchar(20)))) AS FolioMostrar,
                           gv.Fecha AS FechaFactura,
                           v.Nombre AS Proveedor,
                           gv.ProveedorId AS ProveedorInterno,
                           CAST(1 AS BIT) AS EsGV,
                           CAST(0 AS BIT) AS EsOC,
                           gv.PropietarioCFDI,
                           CASE WHEN NULLIF(gv.MercanciaCantidad,0) IS NOT NULL OR NULLIF(LTRIM(RTRIM(gv.MercanciaUnidad)),'') IS NOT NULL OR NULLIF(gv.MercanciaPeso,0) IS NOT NULL THEN CAST(1 AS BIT) ELSE CAST(0 AS BIT) END AS TieneMercanciaMetadata,
                           gv.MercanciaCantidad,
                           gv.MercanciaUnidad,
                           gv.MercanciaPeso,
                           CAST(NULL AS INT) AS ProductoBase,
                        CASE 
                            WHEN gv.Condicion = 1 OR gv.Estatus = 1 THEN '2'
                            WHEN gv.Condicion = 3 OR gv.Estatus = 2 THEN '4'
                            WHEN gv.Estatus = 3 THEN '3'
                            ELSE ''
                        END AS OperationStatus
                    FROM CE_OC.gastos_operativos gv
                    JOIN Global.vw_proveedores v WITH(NOLOCK) ON v.Id = gv.ProveedorId
                    UNION ALL
                    SELECT oc.Id,
                           'OC' AS Origen,
                           ISNULL(NULLIF(oc.Folio,''), NULLIF(oc.Consecu,'')) AS FolioMostrar,
                           oc.FechaOrden AS FechaFactura,
                           v.Nombre AS Proveedor,
                           oc.ProvId AS ProveedorInterno,
                           CAST(0 AS BIT) AS EsGV,
                           CAST(1 AS BIT) AS EsOC,
                           oc.PropietarioCFDI,
                           CASE WHEN NULLIF(oc.MercanciaCantidad,0) IS NOT NULL OR NULLIF(LTRIM(RTRIM(oc.MercanciaUnidad)),'') IS NOT NULL OR NULLIF(oc.MercanciaPeso,0) IS NOT NULL THEN CAST(1 AS BIT) ELSE CAST(0 AS BIT) END AS TieneMercanciaMetadata,
                           oc.MercanciaCantidad,
                           oc.MercanciaUnidad,
                           oc.MercanciaPeso,
                           oc.ProductoBase,
                        oc.Estatus AS OperationStatus
                    FROM CE_OC.orden_compra oc
                    JOIN Global.vw_proveedores v WITH(NOLOCK) ON v.Id = oc.ProvId
                ) n
                WHERE ISNULL(n.OperationStatus, '') NOT IN ('3','4')
                  AND (@p IS NULL OR n.ProveedorInterno = @p)
                ORDER BY n.FechaFactura DESC;";
            // Same query without the supplier predicate; it never references @p. TOP 200 with the
            // date ordering keeps the 200 newest rows.
            const string general = @"
                SELECT TOP 200 n.Id,
                    n.Origen,
                    n.FolioMostrar,
                    n.FechaFactura,
                    n.Proveedor,
                    n.EsGV,
                    n.EsOC,
                    n.PropietarioCFDI,
                    n.TieneMercanciaMetadata,
                    n.MercanciaCantidad,
                    n.MercanciaUnidad,
                    n.MercanciaPeso,
                    n.ProductoBase
                FROM (
                    SELECT gv.Id,
                           'GV' AS Origen,
                           ISNULL(gv.NoDocumento, ltrim(cast(gv.Folio as varchar(20)))) AS FolioMostrar,
                           gv.Fecha AS FechaFactura,
                           v.Nombre AS Proveedor,
                           gv.ProveedorId AS ProveedorInterno,
                           CAST(1 AS BIT) AS EsGV,
                           CAST(0 AS BIT) AS EsOC,
                           gv.PropietarioCFDI,
                           CASE WHEN NULLIF(gv.MercanciaCantidad,0) IS NOT NULL OR NULLIF(LTRIM(RTRIM(gv.MercanciaUnidad)),'') IS NOT NULL OR NULLIF(gv.MercanciaPeso,0) IS NOT NULL THEN CAST(1 AS BIT) ELSE CAST(0 AS BIT) END AS TieneMercanciaMetadata,
                           gv.MercanciaCantidad,
                           gv.MercanciaUnidad,
                           gv.MercanciaPeso,
                           CAST(NULL AS INT) AS ProductoBase,
                        CASE 
                            WHEN gv.Condicion = 1 OR gv.Estatus = 1 THEN '2'
                            WHEN gv.Condicion = 3 OR gv.Estatus = 2 THEN '4'
                            WHEN gv.Estatus = 3 THEN '3'
                            ELSE ''
                        END AS OperationStatus
                    FROM CE_OC.gastos_operativos gv
                    JOIN Global.vw_proveedores v WITH(NOLOCK) ON v.Id = gv.ProveedorId
                    UNION ALL
                    SELECT oc.Id,
                           'OC' AS Origen,
                           ISNULL(NULLIF(oc.Folio,''), NULLIF(oc.Consecu,'')) AS FolioMostrar,
                           oc.FechaOrden AS FechaFactura,
                           v.Nombre AS Proveedor,
                           oc.ProvId AS ProveedorInterno,
                           CAST(0 AS BIT) AS EsGV,
                           CAST(1 AS BIT) AS EsOC,
                           oc.PropietarioCFDI,
                           CASE WHEN NULLIF(oc.MercanciaCantidad,0) IS NOT NULL OR NULLIF(LTRIM(RTRIM(oc.MercanciaUnidad)),'') IS NOT NULL OR NULLIF(oc.MercanciaPeso,0) IS NOT NULL THEN CAST(1 AS BIT) ELSE CAST(0 AS BIT) END AS TieneMercanciaMetadata,
                           oc.MercanciaCantidad,
                           oc.MercanciaUnidad,
                           oc.MercanciaPeso,
                           oc.ProductoBase,
                        oc.Estatus AS OperationStatus
                    FROM CE_OC.orden_compra oc
                    JOIN Global.vw_proveedores v WITH(NOLOCK) ON v.Id = oc.ProvId
                ) n
                WHERE ISNULL(n.OperationStatus, '') NOT IN ('3','4')
                ORDER BY n.FechaFactura DESC;";
            // The supplier filter chooses the query text. The parameter object always carries p,
            // null when there is no filter.
            var sql = proveedorId.HasValue ? porProveedor : general;
            // Cuando no hay filtro de proveedor, pasamos anon-type con null explícito.

            var items = (await db.QueryAsync(sql, new { p = proveedorId }))
                .Select(x => new {
                    Id = (long)x.Id,
                    Origen = (string?)x.Origen ?? "OC",
                    Folio = (string?)x.FolioMostrar ?? "",
                    Fecha = (DateTime?)x.FechaFactura,
                    Proveedor = (string?)x.Proveedor ?? "",
                    EsGV = (bool?)x.EsGV ?? false,
                    EsOC = (bool?)x.EsOC ?? false,
                    PropietarioCFDI = (bool?)x.PropietarioCFDI ?? false,
                    TieneMercanciaMetadata = (bool?)x.TieneMercanciaMetadata ?? false,
                    MercanciaCantidad = (decimal?)x.MercanciaCantidad,
                    MercanciaUnidad = (string?)x.MercanciaUnidad ?? "",
                    MercanciaPeso = (decimal?)x.MercanciaPeso,
                    ProductoBase = (int?)x.ProductoBase
                });
            // In the projection above, null flags become false, a null unit becomes empty and
            // Origen defaults to "OC"; quantities and weight stay nullable.
            return Ok(new { items });
        }
        catch (Exception ex)
        {
            // Query or mapping errors are logged and returned in a 500 body.
            _logger.LogError(ex, "ComprasFlujo: error cargando OCs/Servicios vigentes");
            return StatusCode(500, new { message = ex.Message });
        }
    }

    // =========================================================
    // ============= DASHBOARD POR USUARIO ======================
    // =========================================================

    /// <summary>
    /// 3 contadores del módulo según el estado del CFDI:
    /// - Verde (Asignado): documentos confirmados, listos para PUE/PPD
    /// - Amarillo (Pendientes): CFDIs sin asignar aún, necesitan asignación urgente
    /// - Rojo (Rechazados): CFDIs que se requieren rechazar o documentos rechazados para reasignar
    /// </summary>
    [HttpGet("dashboard")]
    public async Task<IActionResult> Dashboard()
    {
        // Same helper call as the other listing actions, labelled with this action's name.
        EnlaceComercialPro.Services.SqlIdentityHelper.EnsureSecurityContextSelfHeal(HttpContext, _logger, "Dashboard");
        try
        {
            // Owner values come from configuration rows mentioning suppliers, limited to the two
            // listed owners; if that read fails, both are inserted directly. Multi-part CFDIs are
            // red when any link is rejected and green when any link is active. Otherwise:
            // Aprobada, an assignment or a reference flag gives green; a rejected status gives
            // red; a type "I" CFDI whose active linked amounts exceed its total by more than 0.05
            // gives red; anything else is yellow.
            const string sql = @"
                DECLARE @PropCompras TABLE (PropietarioCFDI INT PRIMARY KEY);
                DECLARE @UsuarioActual INT = 0;
                DECLARE @RolesUsuario TABLE (RolId INT PRIMARY KEY);

                BEGIN TRY
                    INSERT INTO @PropCompras (PropietarioCFDI)
                    SELECT DISTINCT ISNULL(Propietario, 0)
                    FROM Global.ConfigDatosExternos (NOLOCK)
                    WHERE (
                            LOWER(LTRIM(RTRIM(ISNULL(CONVERT(VARCHAR(2000), Descripcion), '')))) LIKE '%proveedor%'
                            OR LOWER(LTRIM(RTRIM(ISNULL(CONVERT(VARCHAR(2000), Texto), '')))) LIKE '%proveedor%'
                            OR LOWER(LTRIM(RTRIM(ISNULL(Nombre, '')))) IN ('proveedores', 'proveedor')
                        )
                      AND ISNULL(Propietario, 0) IN (1441, 1442);
                END TRY
                BEGIN CATCH
                    INSERT INTO @PropCompras(PropietarioCFDI) VALUES (1441), (1442);
                END CATCH;

                SELECT @UsuarioActual = ISNULL(TRY_CONVERT(INT, NULLIF(CONVERT(VARCHAR(50), SESSION_CONTEXT(N'UsuarioId')), '')), 0);

                BEGIN TRY
                    INSERT INTO @RolesUsuario (RolId)
                    SELECT ISNULL(Rol, 0) FROM Global.Usuar_Rol (NOLOCK) WHERE Usuario = @UsuarioActual;
                END TRY
                BEGIN CATCH
                END CATCH;

                WITH BaseCfdis AS (
                    SELECT
                        c.Id,
                        c.FechaTimbrado,
                        CASE
                            WHEN ISNULL(c.MaxPartsPerUuid,1) > 1
                                 AND EXISTS (SELECT 1 FROM CE_OC.proveedor_cfdi_documento ch WITH(NOLOCK)
                                             WHERE ch.ProveedorCfdiId = c.Id AND ch.Estatus = 'Rechazada')
                            THEN 'Rojo'
                            WHEN ISNULL(c.MaxPartsPerUuid,1) > 1
                                 AND EXISTS (SELECT 1 FROM CE_OC.proveedor_cfdi_documento ch WITH(NOLOCK)
                                             WHERE ch.ProveedorCfdiId = c.Id AND ch.Estatus NOT IN ('Rechazada','Anulado'))
                            THEN 'Verde'
                            WHEN c.Estatus = 'Aprobada' THEN 'Verde'
                            WHEN c.Estatus IN ('Rechazado','Rechazada') THEN 'Rojo'
                            WHEN c.DocumentoIdAsignado IS NOT NULL OR c.DocumentoTipoAsignado IN ('OC','GV') THEN 'Verde'
                            WHEN NULLIF(LTRIM(RTRIM(c.PPD_RefFactura)), '') IS NOT NULL OR c.EsGV = 1 OR c.EsOC = 1 THEN 'Verde'
                            -- Solo CFDIs EMITIDOS (Tipo='I') cuentan como Rojo real; los Tipo=E/P/T son CFDIs de pago/egreso válidos
                            WHEN ISNULL(c.Tipo,'I') = 'I' AND zp.TotalRelacionado > (ISNULL(c.Total,0) + 0.05) THEN 'Rojo'
                            ELSE 'Amarillo'
                        END AS EstatusVisual,
                        CAST(0 AS BIT) AS EsEn
                    FROM CE_OC.proveedor_cfdi c WITH(NOLOCK)
                    CROSS APPLY (
                        SELECT ISNULL(SUM(ISNULL(z.MontoRelacionado, z.Importe)), 0) AS TotalRelacionado
                        FROM CE_OC.proveedor_cfdi_documento z WITH(NOLOCK)
                        WHERE z.ProveedorCfdiId = c.Id
                          AND z.Estatus NOT IN ('Rechazada', 'Anulado')
                    ) zp
                    WHERE c.PropietarioCFDI IN (SELECT PropietarioCFDI FROM @PropCompras)
                ),
                BaseCarta AS (
                    SELECT
                        c.Id,
                        c.FechaTimbrado,
                        CAST(1 AS BIT) AS EsEn
                    FROM CE_OC.proveedor_cfdi_sin_comprobante c WITH(NOLOCK)
                    WHERE c.PropietarioCFDI IN (SELECT PropietarioCFDI FROM @PropCompras)
                      AND ISNULL(c.Estatus, '') NOT IN ('MostrarFactura', 'Cancelada')
                ),
                Base AS (
                    SELECT Id, FechaTimbrado, EstatusVisual, EsEn FROM BaseCfdis
                    UNION ALL
                    SELECT Id, FechaTimbrado, CAST('Pendiente' AS VARCHAR(20)) AS EstatusVisual, EsEn FROM BaseCarta
                )
                SELECT
                    SUM(CASE WHEN EstatusVisual = 'Verde' THEN 1 ELSE 0 END) AS Verde,
                    SUM(CASE WHEN EstatusVisual = 'Amarillo' THEN 1 ELSE 0 END) AS Amarillo,
                    SUM(CASE WHEN EstatusVisual = 'Rojo' THEN 1 ELSE 0 END) AS Pagado,
                    SUM(CASE WHEN EstatusVisual IN ('Verde', 'Amarillo') THEN 1 ELSE 0 END) AS Activos,
                    SUM(CASE WHEN EsEn = 0 THEN 1 ELSE 0 END) AS CfdisTotal,
                    SUM(CASE WHEN EsEn = 1 THEN 1 ELSE 0 END) AS CartasTotal
                FROM Base;";

            await using var db = await _conexiones.GetConnectionAsync(User);
            // The aggregate always returns one row. SUM over no rows yields NULL, which the ?? 0
            // fallbacks below turn into 0.
            var dash = await db.QuerySingleOrDefaultAsync<dynamic>(sql);
            // El rigor PUE excluye "Amarillo" — solo Verde tiene cumplimiento OK,
            // Pendientes son los nuevos próximos a vencer, Pagado son documentos rechazados fuera del PUE
            int verde = (int)(dash?.Verde ?? 0);
            // Yellow is reported as pendientes.
            int pendientes = (int)(dash?.Amarillo ?? 0);
            // Red arrives in the column named Pagado. A type "I" CFDI with total 1000.00 and
            // 1000.06 linked is counted here; with 1000.05 linked it is not.
            int rechazadosCfdi = (int)(dash?.Pagado ?? 0);
            // This value is always 0 in the response.
            int rechazadosDocs = 0;
            // Activos is green plus yellow, counted in SQL.
            int activos = (int)(dash?.Activos ?? 0);
            int cfdisTotal = (int)(dash?.CfdisTotal ?? 0);
            // Rows from proveedor_cfdi_sin_comprobante carry EsEn=1 and the status "Pendiente", so
            // they count in CartasTotal and total but in none of the color counters: 10 CFDIs and
            // 2 such rows give a total of 12.
            int cartasTotal = (int)(dash?.CartasTotal ?? 0);
            int total = cfdisTotal + cartasTotal;
            // Green as a percentage of all rows, carta rows included, rounded to one decimal: 30
            // green of 80 gives 37.5, and zero rows give 0 instead of a division by zero.
            double pct = total == 0 ? 0 : Math.Round(verde * 100.0 / total, 1);
            return Ok(new { total, verde, pendientes, rechazadosCfdi, rechazadosDocs, activos, cfdisTotal, cartasTotal, pct });
        }
        catch (Exception ex)
        {
            // SQL errors inside the batch's own TRY blocks are absorbed there; anything else
            // reaches this catch and is returned in a 500 body.
            _logger.LogError(ex, "ComprasFlujo: error consultando dashboard");
            return StatusCode(500, new { message = ex.Message });
        }
    }
}
#pragma warning restore CS1998
