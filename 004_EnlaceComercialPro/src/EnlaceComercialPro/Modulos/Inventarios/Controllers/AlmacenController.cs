/*
 * Serves the warehouse back office over HTTP: a page and JSON endpoints that read stock, branches,
 * movements and count history, load physical counts, lock or unlock a branch for counting, and
 * preview or apply inventory adjustments. Branch-bound actions first resolve a branch id, taken
 * from the request or from the session's activeSucursalId claim, and check it against the user's
 * authorized set. Document-bound actions instead look up the branch that owns the document and
 * check that one. Reads go straight to the repositories and mutations go through the inventory
 * service. Applying an inventory hands the service a delegate that posts each adjustment to the
 * external bridge and turns any failure into an unsuccessful result instead of an exception.
 */
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using EnlaceComercialPro.Repositories;
using SynoBex.Modulos.Inventarios.Datos;
using SynoBex.Modulos.Inventarios.Servicios;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Caching.Memory;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers;

/// <summary>
/// Class-level attributes apply to every action; mutation endpoints add their own
/// RequiresPermission(PERMISO_MUTAR) and ValidateAntiForgeryToken, so a user with only a read
/// permission can list but not change anything.
/// </summary>
[Authorize(Policy = "Interno")]
// COMPUERTA DE MÓDULO: visible con MOD_INVENTARIOS o MOD_COMERCIAL.
// Lectura con cualquiera de los permisos listados; las mutaciones exigen "Almacen".
[RequiresModule("MOD_INVENTARIOS", "MOD_COMERCIAL")]
[RequiresPermission("Existencias", "Almacen", "Inventarios", "Productos")]
[Route("Almacen")]
public class AlmacenController : Controller
{
    // Permiso catálogo usado por los endpoints de mutación.
    private const string PERMISO_MUTAR = "Almacen";

    // Longitud mínima/máxima del motivo obligatorio en cancelar toma y aplicar inventario.
    private const int MOTIVO_MIN = 5;
    /// <summary>
    /// Both limits are checked after trimming: a reason shorter than MOTIVO_MIN is rejected, while
    /// a longer one is cut to MOTIVO_MAX characters instead of being refused, so 600 characters
    /// become 500.
    /// </summary>
    private const int MOTIVO_MAX = 500;

    /// <summary>
    /// Repositories serve the read endpoints and the document-to-branch lookup, while the service
    /// performs the count loading, locking and application.
    /// </summary>
    private readonly IInventoryRepository _inventoryRepo;
    private readonly ICatalogRepository _catalogRepo;
    private readonly IInventoryService _inventoryService;
    /// <summary>
    /// The cache and the connection-string accessor are not used directly here; they are passed on
    /// to LicenciasAccessFilter to compute the authorized branches and to the document-branch
    /// lookup.
    /// </summary>
    private readonly IMemoryCache _cache;
    private readonly IConnectionStringAccessor _csAccessor;
    /// <summary>
    /// The factory builds a fresh HTTP client per bridge call with the timeout requested by
    /// EnviarAjusteBridgeAsync; that client is disposed at the end of each call.
    /// </summary>
    private readonly BridgeHttpClientFactory _bridgeFactory;
    private readonly ILogger<AlmacenController> _logger;

    public AlmacenController(
        IInventoryRepository inventoryRepo,
        ICatalogRepository catalogRepo,
        IInventoryService inventoryService,
        IConfiguration config,
        IMemoryCache cache,
        IConnectionStringAccessor csAccessor,
        BridgeHttpClientFactory bridgeFactory,
        ILogger<AlmacenController> logger)
    {
        _inventoryRepo = inventoryRepo;
        _catalogRepo = catalogRepo;
        _inventoryService = inventoryService;
        _cache = cache;
        _csAccessor = csAccessor;
        _bridgeFactory = bridgeFactory;
        _logger = logger;
    }

    [HttpGet("")]
    public IActionResult Index()
    {
        // The claim-derived branch goes to the view as its initial selection; it is 0 when the
        // session has no valid active branch.
        ViewData["ModuleName"] = "Inventario General";
        ViewData["SucursalId"] = GetSucursalIdFromClaim();
        return View();
    }

    // === API METHODS ===

    private string UsuarioActual => User.Identity?.Name ?? "Sistema";

    /// <summary>
    /// Produces the set of branch ids the user may see; GetAlmacenes treats a null set as no
    /// restriction, and the other readers pass it unchanged to the repository for filtering.
    /// </summary>
    private Task<HashSet<int>?> SucursalesScopeAsync()
        => SucursalesAutorizadas.ObtenerAsync(User, _csAccessor, _cache);

    /// <summary>
    /// Inventario global de las sucursales autorizadas. Con <c>page</c> responde paginado.
    /// </summary>
    [HttpGet("api/inventario")]
    public async Task<IActionResult> GetInventario(
        [FromQuery] int? page = null,
        [FromQuery] int size = 100,
        [FromQuery] string? search = null)
    {
        try
        {
            var scope = await SucursalesScopeAsync();
            // The query string picks the response shape: with page the result is an object with
            // items and total, without it a plain array of the whole scope, and size and search
            // are then ignored.
            if (page.HasValue)
            {
                // Bounds stop oversized or empty pages: page=0 and size=1000 become page 1 with
                // 500 rows, and the values actually used are echoed back to the client.
                size = Math.Clamp(size, 1, 500);
                var p = Math.Max(1, page.Value);
                var (items, total) = await _inventoryRepo.GetInventarioGlobalPaginadoAsync(scope, p, size, search);
                return Ok(new { items, total, page = p, size });
            }

            var data = await _inventoryRepo.GetInventarioGlobalAsync(scope);
            return Ok(data);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error obteniendo inventario");
            return StatusCode(500, new { success = false, message = "Error obteniendo inventario" });
        }
    }

    /// <summary>
    /// Lista de sucursales; solo regresa las autorizadas para el usuario.
    /// </summary>
    [HttpGet("api/lista")]
    public async Task<IActionResult> GetAlmacenes()
    {
        // Materialized into a list so it can be filtered in memory by the scope read right after.
        var list = (await _catalogRepo.GetAlmacenesGlobalAsync()).ToList();
        var scope = await SucursalesScopeAsync();
        // Null scope returns every branch; an empty set leaves an empty list because no DepotID
        // matches.
        if (scope != null)
            list = list.Where(a => scope.Contains((int)a.DepotID)).ToList();
        return Ok(list);
    }

    /// <summary>
    /// Autocomplete de productos (mínimo 2 caracteres).
    /// </summary>
    [HttpGet("api/productos/busqueda")]
    public async Task<IActionResult> BuscarProductos(string query)
    {
        // One-character or blank queries return an empty array with 200 instead of an error, so an
        // autocomplete box can call on every keystroke.
        if (string.IsNullOrWhiteSpace(query) || query.Length < 2)
            return Ok(Array.Empty<object>());

        var scope = await SucursalesScopeAsync();
        // Scope explícitamente vacío = ninguna sucursal autorizada = no devolver nada (no abrir el catálogo).
        if (scope is { Count: 0 })
            return Ok(Array.Empty<object>());
        // The catalog search itself takes no scope, so the empty-scope check above is the only
        // branch gate for this endpoint.
        return Ok(await _catalogRepo.BuscarProductosAsync(query));
    }

    /// <summary>
    /// Historial de movimientos de almacén de las sucursales autorizadas.
    /// </summary>
    [HttpGet("api/movimientos")]
    public async Task<IActionResult> GetMovimientos()
    {
        try
        {
            var scope = await SucursalesScopeAsync();
            var data = await _inventoryRepo.GetMovimientosAlmacenAsync(scope);
            return Ok(data);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error obteniendo movimientos de almacén");
            return StatusCode(500, new { error = "Error obteniendo movimientos" });
        }
    }

    [HttpGet("api/trigger-status")]
    public async Task<IActionResult> GetTriggerStatus([FromQuery] int sucursalId = 0)
    {
        // Authorization runs outside the try, so a bad or unauthorized branch produces 400 or 403
        // and never the generic 500.
        var (sucFinal, autorizacionResult) = await ResolverSucursalAutorizadaAsync(sucursalId);
        if (autorizacionResult != null)
            return autorizacionResult;

        try
        {
            var status = await _inventoryService.GetTriggerStatusAsync(sucFinal);
            return Ok(status);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error obteniendo estado de triggers para {Suc}", sucFinal);
            return StatusCode(500, new { success = false, message = "Error consultando estado del inventario" });
        }
    }

    /// <summary>SOLO toggle (activar/cancelar). La instalación vive en trigger-install.</summary>
    [HttpPost("api/trigger-toggle")]
    [ValidateAntiForgeryToken]
    [RequiresPermission(PERMISO_MUTAR)]
    public async Task<IActionResult> ToggleTrigger([FromBody] ToggleTriggerRequest req)
    {
        // Action is trimmed and lower-cased so " Activate " matches; a null body leaves action
        // null and falls through to the invalid-action response.
        var action = req?.Action?.Trim().ToLowerInvariant();
        // Si no llega acción pero sí activar (bool), se normaliza a la acción equivalente.
        if (string.IsNullOrWhiteSpace(action) && req?.Activar is not null)
            action = req.Activar.Value ? "activate" : "cancel";
        // After the Activar fallback only the two literal actions are accepted, so activar=true
        // gives "activate" and activar=false gives "cancel".
        if (action is not ("activate" or "cancel"))
            return BadRequest(new { success = false, message = "Acción invalida" });

        // req cannot be null here because a null body already failed the action check; the reason
        // is trimmed before its length is checked.
        var motivoCancel = (req!.Motivo ?? "").Trim();
        // Only cancelling requires a reason; activating accepts an empty one, but any reason sent
        // is still truncated to MOTIVO_MAX.
        if (action == "cancel" && motivoCancel.Length < MOTIVO_MIN)
            return BadRequest(new { success = false, message = $"El motivo debe tener al menos {MOTIVO_MIN} caracteres para cancelar una toma." });

        if (motivoCancel.Length > MOTIVO_MAX)
            motivoCancel = motivoCancel[..MOTIVO_MAX];

        // Input is validated before the branch is resolved, so a malformed request gets 400 even
        // when the branch would not be authorized.
        var (sucFinal, autorizacionResult) = await ResolverSucursalAutorizadaAsync(req.SucursalId);
        if (autorizacionResult != null)
            return autorizacionResult;

        try
        {
            // The tuple's second element is only filled by a cancel; when it is null the response
            // reports zero cancelled counts and zero discarded lines.
            var (status, cancel) = await _inventoryService.ToggleInventoryLockAsync(action!, sucFinal, UsuarioActual, motivoCancel);
            return Ok(new
            {
                success = true,
                enabled = status.Enabled,
                documentId = status.DocumentId,
                sucursalId = sucFinal,
                tomasCanceladas = cancel?.TomasCanceladas ?? 0,
                partidasDescartadas = cancel?.PartidasDescartadas ?? 0
            });
        }
        catch (InventarioNegocioException ex)
        {
            // Business-rule failures go back as 400 with their message and needsInstall flag,
            // which tells the client the trigger must be installed through trigger-install first.
            return BadRequest(new { success = false, message = ex.Message, needsInstall = ex.NecesitaInstalar });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error toggleando bloqueo de inventario para {Action} en sucursal {Suc}", action, sucFinal);
            return StatusCode(500, new { success = false, message = "Error en lock/unlock" });
        }
    }

    /// <summary>
    /// Instalación segregada del trigger de snapshot. Requiere token antiforgery,
    /// rol administrativo y el permiso "Almacen".
    /// </summary>
    [HttpPost("api/trigger-install")]
    [ValidateAntiForgeryToken]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [RequiresPermission(PERMISO_MUTAR)]
    public async Task<IActionResult> InstallTrigger()
    {
        // The user name is captured once so the service call and the error log record the same
        // value.
        var usuario = UsuarioActual;
        try
        {
            await _inventoryService.InstalarTriggersAsync(usuario);
            return Ok(new { success = true, message = "Trigger de snapshot instalado correctamente." });
        }
        catch (InventarioNegocioException ex)
        {
            return BadRequest(new { success = false, message = ex.Message });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error instalando trigger de snapshot por usuario {Usuario}", usuario);
            return StatusCode(500, new { success = false, message = "Error instalando el trigger de snapshot" });
        }
    }

    // === INYECCIÓN DE CONTEO FÍSICO ===

    [HttpPost("api/inventario/inyectar")]
    [ValidateAntiForgeryToken]
    [RequiresPermission(PERMISO_MUTAR)]
    public async Task<IActionResult> InyectarConteo([FromBody] InyectarConteoBody req)
    {
        // Checks run cheapest first and all happen before any database access: body and id, item
        // presence, per-item quantity, item count, code length, key length and mode.
        if (req == null || req.DocumentId <= 0)
            return BadRequest(new { success = false, message = "DocumentId inválido" });

        if (req.Items == null || req.Items.Count == 0)
            return BadRequest(new { success = false, message = "Items está vacío" });

        // Each quantity must be a finite number between 0 and 999,999,999, so NaN, infinities,
        // negatives or a null entry reject the whole batch instead of skipping the bad item.
        if (req.Items.Any(it => it == null || double.IsNaN(it.Cantidad) || double.IsInfinity(it.Cantidad) || it.Cantidad < 0 || it.Cantidad > 999_999_999))
            return BadRequest(new { success = false, message = "Items contiene valores nulos o cantidades fuera de rango" });
        if (req.Items.Count > 50_000)
            return BadRequest(new { success = false, message = "Demasiados items (máximo 50,000)" });

        // Longitud máxima del código de producto/EAN.
        if (req.Items.Any(it => it.Codigo != null && it.Codigo.Trim().Length > 50))
            return BadRequest(new { success = false, message = "Codigo de producto/EAN requerido (máx 50 caracteres)" });

        // The idempotency key is optional; when sent, its trimmed length may be at most 64
        // characters, and it is forwarded untrimmed to the service.
        if (req.IdempotencyKey != null && req.IdempotencyKey.Trim().Length > 64)
            return BadRequest(new { success = false, message = "IdempotencyKey excede el máximo de 64 caracteres" });

        // A null mode is allowed and passed through as is; otherwise only "snapshot" or
        // "ultima_entrada" are accepted, ignoring case.
        if (req.Modo != null
            && !string.Equals(req.Modo, "snapshot", StringComparison.OrdinalIgnoreCase)
            && !string.Equals(req.Modo, "ultima_entrada", StringComparison.OrdinalIgnoreCase))
            return BadRequest(new { success = false, message = "Modo de captura no válido" });

        // Ownership check: el documento debe pertenecer a una sucursal autorizada (evita IDOR
        // pasando un DocumentId arbitrario). Si el caller envía SucursalId, debe coincidir
        // con la sucursal real del documento.
        var depotDoc = await GetDepotDeDocInventarioAsync(req.DocumentId);
        // The branch comes from the document, not the client: a missing document gives 404 before
        // any authorization decision.
        if (!depotDoc.HasValue)
            return NotFound(new { success = false, message = "Documento de inventario no encontrado" });
        // A SucursalId of 0 skips this comparison; for example, document 42 stored in branch 3
        // with SucursalId 5 gives 400, and with SucursalId 3 proceeds.
        if (req.SucursalId > 0 && req.SucursalId != depotDoc.Value)
            return BadRequest(new { success = false, message = "SucursalId no coincide con el documento de inventario" });
        // The permission check uses the document's own branch, so a caller who omits SucursalId is
        // still limited to branches they are authorized for.
        if (!await IsSucursalAutorizadaAsync(depotDoc.Value))
            return Forbid();

        try
        {
            var res = await _inventoryService.InyectarConteoAsync(
                req.DocumentId,
                req.Items,
                UsuarioActual,
                req.IdempotencyKey,
                req.Modo);
            // The service result is copied field by field so the client always gets the same keys,
            // including the not-found, non-inventory, lot and ambiguous item lists.
            var payload = new
            {
                success = res.Success,
                message = res.Message,
                insertados = res.Insertados,
                duplicado = res.Duplicado,
                modo = res.Modo,
                noEncontrados = res.NoEncontrados,
                noInventariables = res.NoInventariables,
                conLote = res.ConLote,
                ambiguos = res.Ambiguos
            };
            // success == false => la petición fue rechazada: el cliente debe interpretarlo como error.
            return res.Success ? Ok(payload) : BadRequest(payload);
        }
        catch (InventarioNegocioException ex)
        {
            return BadRequest(new { success = false, message = ex.Message });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error inyectando conteo al documento {DocumentId}", req.DocumentId);
            return StatusCode(500, new { success = false, message = "Error interno al inyectar el conteo" });
        }
    }

    /// <summary>Inventario actual de la sucursal.</summary>
    [HttpGet("api/inventario/actual")]
    public async Task<IActionResult> GetInventarioActual(int sucursalId = 0)
    {
        // With sucursalId omitted the active branch from the session claim is used, so the page
        // can call this without passing an id.
        var (sucFinal, autorizacionResult) = await ResolverSucursalAutorizadaAsync(sucursalId);
        if (autorizacionResult != null)
            return autorizacionResult;

        try
        {
            var data = await _inventoryRepo.GetInventarioActualAsync(sucFinal);
            return Ok(data);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error obteniendo inventario actual para {Suc}", sucFinal);
            return StatusCode(500, new { success = false, message = "Error obteniendo inicial" });
        }
    }

    // Devuelve si el usuario tiene un rol administrativo que puede autorizar ajustes grandes.
    private bool PuedeAutorizarAjusteGrande()
        => User.IsInRole("Admin") || User.IsInRole("SuperAdmin") || User.IsInRole("Administrador");

    /// <summary>
    /// Vista previa (dry-run) de un ajuste de inventario. No escribe nada. Si el documento
    /// no admite el ajuste, responde 400.
    /// </summary>
    [HttpGet("api/inventario/preview-ajuste")]
    public async Task<IActionResult> PreviewAjuste([FromQuery] int documentId)
    {
        // Zero or negative ids are rejected before any lookup so they never reach the repository.
        if (documentId <= 0)
            return BadRequest(new { success = false, message = "documentId inválido" });

        // Ownership: el documento debe pertenecer a una sucursal autorizada.
        var depotDoc = await GetDepotDeDocInventarioAsync(documentId);
        if (!depotDoc.HasValue)
            return NotFound(new { success = false, message = "Documento de inventario no encontrado" });
        if (!await IsSucursalAutorizadaAsync(depotDoc.Value))
            return Forbid();

        try
        {
            var preview = await _inventoryRepo.PreviewAjusteAsync(documentId);
            // The flag is set on the repository result after it returns, letting the preview show
            // whether this user may approve an adjustment above the threshold.
            preview.PuedeAutorizar = PuedeAutorizarAjusteGrande();
            return Ok(preview);
        }
        catch (InventarioNegocioException ex)
        {
            return BadRequest(new { success = false, message = ex.Message });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error generando preview de ajuste para {DocumentId}", documentId);
            return StatusCode(500, new { success = false, message = "Error interno generando el resumen del ajuste" });
        }
    }

    /// <summary>
    /// Aplica el inventario de la sucursal autorizada. Si se envía DocumentId, debe pertenecer
    /// a esa sucursal. El ajuste se envía al bridge de ajustes.
    /// </summary>
    [HttpPost("api/inventario/aplicar")]
    [ValidateAntiForgeryToken]
    [RequiresPermission(PERMISO_MUTAR)]
    public async Task<IActionResult> AplicarInventario([FromBody] AplicarInventarioRequest req)
    {
        // Null is checked first because the reason validation reads req.Motivo.
        if (req == null)
            return BadRequest(new { success = false, message = "Solicitud inválida" });

        // Unlike cancelling a count, applying always requires a reason of at least MOTIVO_MIN
        // characters after trimming.
        var motivo = (req.Motivo ?? "").Trim();
        if (motivo.Length < MOTIVO_MIN)
            return BadRequest(new { success = false, message = $"El motivo es obligatorio (mínimo {MOTIVO_MIN} caracteres)." });
        if (motivo.Length > MOTIVO_MAX)
            motivo = motivo[..MOTIVO_MAX];

        // A SucursalId of 0 falls back to the session's active branch, which then must be
        // authorized.
        var (suc, autorizacionResult) = await ResolverSucursalAutorizadaAsync(req.SucursalId);
        if (autorizacionResult != null)
            return autorizacionResult;

        // DocumentId is optional; when sent it must belong to the branch just resolved, so a
        // document from another branch, even an authorized one, is refused with 400.
        if (req.DocumentId > 0)
        {
            var depotDoc = await GetDepotDeDocInventarioAsync(req.DocumentId);
            if (!depotDoc.HasValue || depotDoc.Value != suc)
                return BadRequest(new { success = false, message = "El documento no corresponde a la sucursal del inventario activo." });
        }

        try
        {
            var p = new AplicarInventarioParams
            {
                SucursalId = suc,
                Usuario = UsuarioActual,
                Motivo = motivo,
                DocumentIdEsperado = Math.Max(0, req.DocumentId),
                PuedeAutorizarSobreUmbral = PuedeAutorizarAjusteGrande()
            };

            // The bridge sender is passed as a delegate, so the service decides when and how often
            // adjustments are posted and receives failures as unsuccessful results, not
            // exceptions.
            var res = await _inventoryService.AplicarInventarioAsync(p, EnviarAjusteBridgeAsync);

            return Ok(res);
        }
        catch (InventarioNegocioException ex) when (string.Equals(ex.Codigo, "PRE_VALOR_VAYAS_CENTRO", StringComparison.Ordinal))
        {
            return StatusCode(409, new { success = false, message = ex.Message, codigo = ex.Codigo });
        }
        catch (InventarioNegocioException ex)
        {
            return BadRequest(new { success = false, message = ex.Message, codigo = ex.Codigo });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al subir inventario para {Suc}", suc);
            return StatusCode(500, new { success = false, message = "Error interno al procesar el inventario" });
        }
    }

    // === BRIDGE DE AJUSTES ===

    private static readonly System.Text.Json.JsonSerializerOptions _jsonWeb =
        new System.Text.Json.JsonSerializerOptions(System.Text.Json.JsonSerializerDefaults.Web);

    /// <summary>POST a /api/ajustes del bridge. Timeout ~15 s; 4xx/5xx o fallo de red => resultado
    /// no exitoso con mensaje: nunca lanza excepción hacia arriba.</summary>
    private async Task<AjusteBridgeResult> EnviarAjusteBridgeAsync(AjusteBridgeRequest req)
    {
        try
        {
            // The 15-second timeout is set on the client; when it expires HttpClient raises
            // TaskCanceledException, handled by its own catch below.
            using var http = _bridgeFactory.Create(TimeSpan.FromSeconds(15));
            // Web defaults serialize camelCase property names, matching the lower-case keys read
            // back by ParsearRespuestaBridge.
            var json = System.Text.Json.JsonSerializer.Serialize(req, _jsonWeb);
            using var content = new StringContent(json, System.Text.Encoding.UTF8, "application/json");
            using var response = await http.PostAsync("/api/ajustes", content);

            var body = await response.Content.ReadAsStringAsync();

            // The body is parsed before the status check so an error response can still supply its
            // own message for the user.
            var parsed = ParsearRespuestaBridge(body);

            if (!response.IsSuccessStatusCode)
            {
                _logger.LogWarning("Bridge Lupita rechazó ajuste (HTTP {Status}) tipo={Tipo} ref={Ref}",
                    (int)response.StatusCode, req.Tipo, req.ReferenciaTomaId);
                var mensaje = parsed?.Mensaje;
                // Falls back to a fixed text by status only when the body had no message or error
                // field: 400 and 409 get specific messages, any other code is quoted, for example
                // "devolvió 502".
                if (mensaje is null)
                    mensaje = (int)response.StatusCode switch
                    {
                        400 => "El bridge de Lupita rechazó la petición.",
                        409 => "El documento ya no está en estado INVENTORY en Lupita (no se tocó).",
                        _ => $"El bridge de Lupita devolvió {(int)response.StatusCode}."
                    };
                return new AjusteBridgeResult { Success = false, Mensaje = mensaje };
            }

            // A 2xx with an empty or unparseable body is still a failure, so success is reported
            // only when the bridge returned a JSON object whose success field is true.
            return parsed ?? new AjusteBridgeResult { Success = false, Mensaje = "Respuesta vacía del bridge." };
        }
        catch (TaskCanceledException ex)
        {
            _logger.LogError(ex, "Timeout invocando bridge de Lupita (tipo={Tipo} ref={Ref})", req.Tipo, req.ReferenciaTomaId);
            return new AjusteBridgeResult { Success = false, Mensaje = "Timeout contactando con Lupita." };
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error invocando bridge de Lupita (tipo={Tipo} ref={Ref})", req.Tipo, req.ReferenciaTomaId);
            return new AjusteBridgeResult { Success = false, Mensaje = "No se pudo contactar con Lupita." };
        }
    }

    /// <summary>Parsea la respuesta JSON del bridge a AjusteBridgeResult.</summary>
    private static AjusteBridgeResult? ParsearRespuestaBridge(string? body)
    {
        // A null return means the body gave nothing usable; callers then fall back to their own
        // messages.
        if (string.IsNullOrWhiteSpace(body)) return null;
        try
        {
            using var doc = System.Text.Json.JsonDocument.Parse(body);
            var root = doc.RootElement;
            // Arrays or scalars at the root are treated like an unreadable body instead of an
            // empty result.
            if (root.ValueKind != System.Text.Json.JsonValueKind.Object) return null;
            var result = new AjusteBridgeResult();

            // Property lookup ignores case and scans every member; a missing name returns a
            // default element whose ValueKind is Undefined, which every check below treats as
            // absent.
            System.Text.Json.JsonElement Get(string name)
            {
                foreach (var p in root.EnumerateObject())
                    if (string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase)) return p.Value;
                return default;
            }

            var okEl = Get("success");
            // Only a JSON true counts: "true" as a string, 1 or a missing field all leave Success
            // false.
            result.Success = okEl.ValueKind == System.Text.Json.JsonValueKind.True;

            var celIdEl = Get("celId");
            // The id is accepted as a JSON number or as a numeric string, so 123 and "123" both
            // give DocumentId 123; anything else leaves it unset.
            if (celIdEl.ValueKind == System.Text.Json.JsonValueKind.Number && celIdEl.TryGetInt64(out var cel))
                result.DocumentId = cel;
            else if (celIdEl.ValueKind == System.Text.Json.JsonValueKind.String && long.TryParse(celIdEl.GetString(), out var cel2))
                result.DocumentId = cel2;

            result.Folio = FirstString(Get("folio"));
            // The message field wins over error; both accept strings or numbers, and numbers are
            // kept in their raw JSON text.
            result.Mensaje = FirstString(Get("message")) ?? FirstString(Get("error"));

            // Objects, arrays, booleans and nulls yield null, so a structured error object never
            // ends up as the message text.
            static string? FirstString(System.Text.Json.JsonElement e) => e.ValueKind switch
            {
                System.Text.Json.JsonValueKind.String => e.GetString(),
                System.Text.Json.JsonValueKind.Number => e.GetRawText(),
                _ => null
            };

            // Total que el bridge calculó para el documento cerrado.
            var costoEl = Get("costoTotal");
            // The total is kept only when it is a JSON number that fits a decimal; a string or an
            // out-of-range value leaves it unset.
            if (costoEl.ValueKind == System.Text.Json.JsonValueKind.Number && costoEl.TryGetDecimal(out var ct))
                result.CostoTotal = ct;

            // The message is cut at 500 characters so a long bridge error does not pass whole into
            // the caller's result.
            if (result.Mensaje is { Length: > 500 }) result.Mensaje = result.Mensaje[..500];
            return result;
        }
        catch
        {
            // Any parse failure, such as malformed JSON, is swallowed and reported as null instead
            // of an exception.
            return null;
        }
    }

    /// <summary>Histórico de documentos de inventario de las sucursales autorizadas.</summary>
    [HttpGet("api/inventario/historial")]
    public async Task<IActionResult> GetHistorialInventario()
    {
        try
        {
            // The same scope set used by GetInventario limits the history to authorized branches.
            var scope = await SucursalesScopeAsync();
            var data = await _inventoryRepo.GetHistorialInventarioAsync(scope);
            return Ok(data);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error obteniendo historial inventario");
            return StatusCode(500, new { error = "Error obteniendo histórico" });
        }
    }

    /// <summary>Detalle completo de un documento del histórico.</summary>
    [HttpGet("api/inventario/detalle/{documentId}")]
    public async Task<IActionResult> GetDetalleInventario(int documentId)
    {
        if (documentId <= 0)
            return BadRequest(new { error = "documentId inválido" });

        // Ownership check: se resuelve la sucursal del documento y se verifica que esté autorizada.
        var depot = await GetDepotDeDocInventarioAsync(documentId);
        if (!depot.HasValue)
            return NotFound(new { error = "Documento de inventario no encontrado" });
        if (!await IsSucursalAutorizadaAsync(depot.Value))
            return Forbid();

        try
        {
            var data = await _inventoryRepo.GetDetalleDocumentoAsync(documentId);
            return Ok(data);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error obteniendo detalle de documento {DocumentId}", documentId);
            return StatusCode(500, new { error = "Error obteniendo detalle" });
        }
    }

    /// <summary>Extrae la sucursal activa del claim de la sesión. 0 si no está.</summary>
    private int GetSucursalIdFromClaim()
    {
        // Reads the activeSucursalId claim; a missing, non-numeric or non-positive value such as
        // "abc" or "-2" becomes 0, meaning no active branch.
        var s = User.FindFirst("activeSucursalId")?.Value;
        return int.TryParse(s, out var id) && id > 0 ? id : 0;
    }

    /// <summary>
    /// Valida que la sucursal pedida esté autorizada para el usuario.
    /// Si la sucursal es 0 usa la del claim.
    /// Retorna (sucursalResuelta, accionError). Si accionError != null, retornar ese.
    /// </summary>
    private async Task<(int sucursalId, IActionResult? error)> ResolverSucursalAutorizadaAsync(int sucursalSolicitada)
    {
        // Negative ids are a client error; 0 is not, and means use the session's branch.
        if (sucursalSolicitada < 0)
            return (0, BadRequest(new { success = false, message = "sucursalId inválido" }));

        // For example, request 0 with claim "7" resolves to 7, request 4 stays 4 whatever the
        // claim, and the chosen id must still pass the authorization check below.
        int suc = sucursalSolicitada > 0 ? sucursalSolicitada : GetSucursalIdFromClaim();
        // Both request and claim missing gives 400, not 403, because there is no branch to
        // authorize.
        if (suc <= 0)
            return (0, BadRequest(new { success = false, message = "No hay sucursal activa en la sesión" }));

        if (!await IsSucursalAutorizadaAsync(suc))
            return (0, Forbid());

        // On success the error slot is null and callers use the resolved id; on failure the id is
        // 0 and callers must return the error at once.
        return (suc, null);
    }


    /// <summary>
    /// Resuelve la sucursal de un documento de inventario. Devuelve null si el documento
    /// no existe o no es de inventario. Se usa para verificar ownership antes de operar
    /// con un DocumentId recibido del cliente.
    /// </summary>
    private Task<int?> GetDepotDeDocInventarioAsync(int documentId)
        => _inventoryRepo.GetDepotDeDocumentoInventarioAsync(_csAccessor.GetConexionIBC() ?? "", documentId);

    /// <summary>
    /// Verifica que una sucursal esté autorizada para el usuario actual.
    /// </summary>
    private Task<bool> IsSucursalAutorizadaAsync(int sucursalId)
        => SucursalesAutorizadas.EsAutorizadaAsync(User, _csAccessor, _cache, sucursalId);
}
