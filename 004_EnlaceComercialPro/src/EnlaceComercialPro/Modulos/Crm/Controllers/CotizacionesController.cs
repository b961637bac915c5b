/*
 * Serves the quotation back office: pages, the JSON API for listing, detail and saving, status
 * changes, deletion, public links, email, PDF and preview, merging, versioning, approval,
 * acceptance, product mapping and order generation. Most actions that touch an existing quote
 * first call PuedeVerAsync, which lets through the owner or anyone holding the view-all
 * permission, while reads pass the user's data scope to the repository. Saving, merging and
 * creating a version all end in GateAprobacionFailClosedAsync. That method can first run
 * DerivarDescuentoEfectivoAsync to store the effective discount, then asks the advanced service
 * whether approval is needed, and treats any failure as pending approval. ERP reads (catalogue,
 * invoice folios, list prices, legacy mapping seed) open short-lived SqlConnections from the
 * company context's connection string, and several of them are optional so a slow or missing ERP
 * does not break the main operation.
 */
using EnlaceComercialPro.Services.Crm;
using System.Data;
using System.Net;
using System.Security.Claims;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Helpers;
using EnlaceComercialPro.Modulos.Crm.Datos;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Configuration;
using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;

namespace EnlaceComercialPro.Modulos.Crm.Controllers
{
    /// <summary>
    /// Every action inherits the Crm.Read policy and the module and permission filters declared
    /// here; individual actions add narrower checks such as TienePermiso or PuedeVerAsync on top of
    /// them.
    /// </summary>
    [Authorize(Policy = "Crm.Read")]
    [Route("Crm/Cotizaciones")]
    [ModuloActivo("MOD_CRM")]
    [RequiresPermission("CRM.Cotizaciones", "CrmConfiguracion.General")]
    public class CotizacionesController : Controller
    {
        /// <summary>
        /// Used for quote reads scoped by user, saving, deletion, status changes and the
        /// pending-approval and gate-pending marks the approval flow relies on.
        /// </summary>
        private readonly ICotizacionesRepository _repo;
        /// <summary>
        /// Owns the approval gate, effective discount storage, public links, merging, versioning
        /// and approve/reject operations that this controller delegates to.
        /// </summary>
        private readonly ICotizacionesAvanzadoService _avanzado;
        private readonly ICotizacionPdfService _pdf;
        /// <summary>
        /// Supplies ConnectionString for every ERP SqlConnection opened here and EmpresaActual, the
        /// company key that scopes product mappings; an empty value of either short-circuits the
        /// endpoints that need it.
        /// </summary>
        private readonly ICompanyContext _lorlerel;
        private readonly IPipelineAvanzadoService _pipeline;
        /// <summary>
        /// Opens connections to the CRM database, where cfg_ProductoMapeo lives, as opposed to the
        /// ERP connection built from _lorlerel.
        /// </summary>
        private readonly ICrmDbContext _crmDb;
        private readonly ILogger<CotizacionesController> _log;

        public CotizacionesController(ICotizacionesRepository repo, ICotizacionesAvanzadoService avanzado, ICotizacionPdfService pdf, ICompanyContext lorlerel, IPipelineAvanzadoService pipeline, ICrmDbContext crmDb, ILogger<CotizacionesController> log)
        {
            _repo = repo;
            _avanzado = avanzado;
            _pdf = pdf;
            _lorlerel = lorlerel;
            _pipeline = pipeline;
            _crmDb = crmDb;
            _log = log;
        }

        // ✅ Identidad del actor tomada del usuario autenticado (no de la empresa activa)
        private string Usuario() => User.Identity?.Name ?? "SISTEMA";

        // ⛔ BLINDAJE: solo el dueño de la cotización; con permiso de ver todas, acceso total
        private async Task<bool> PuedeVerAsync(int id)
        {
            // Holders of the view-all permission skip the owner lookup, so no database call is
            // made for them.
            if (User.TienePermiso("CRM.Cotizaciones_VerTodas")) return true;
            // A null owner never equals the user name, so a missing quote yields false and callers
            // answer 403 rather than 404.
            var dueno = await _repo.DuenoDeAsync(id);
            return string.Equals(dueno, Usuario(), StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Only sets the title and active menu marker; no quote data is loaded by this action.
        /// </summary>
        [HttpGet("")]
        public IActionResult Index() { ViewData["Title"] = "Cotizaciones"; ViewBag.MenuActivo = "Cotizaciones"; return View(); }

        /// <summary>
        /// Visibility here comes from the data scope passed to GetDetalleAsync rather than from
        /// PuedeVerAsync; a quote that is missing or outside that scope comes back null and yields
        /// 404.
        /// </summary>
        [HttpGet("detalle/{id:int}")]
        public async Task<IActionResult> Detalle(int id)
        {
            var d = await _repo.GetDetalleAsync(id, User.DataScopeUser());
            if (d == null) return NotFound();
            // Without a web folio the numeric id is used, so quote 42 with no FolioWeb gets the
            // title 'Cotización 42'.
            ViewData["Title"] = $"Cotización {d.Cabecera.FolioWeb ?? id.ToString()}";
            return View(d);
        }

        [HttpGet("api/listar")]
        public async Task<IActionResult> Listar([FromQuery] string? estatus, [FromQuery] string? texto)
        {
            // ToList materializes the rows so FacturaFolio can be set on the same objects that are
            // serialized at the end.
            var resultado = (await _repo.ListarAsync(estatus, texto, User.DataScopeUser())).ToList();

            // Enriquecimiento con el ERP: una cotización convertida (IdPedidoGenerado) muestra
            // su folio de factura. Si el ERP no responde, se omite sin romper el listado.
            try
            {
                // Only positive order ids are collected and deduplicated, so two quotes pointing
                // at order 15 produce one lookup key.
                var idsPedido = resultado.Where(c => c.IdPedidoGenerado.HasValue && c.IdPedidoGenerado > 0)
                    .Select(c => c.IdPedidoGenerado!.Value).Distinct().ToList();
                // No ERP connection is opened when no listed quote has an order.
                if (idsPedido.Count > 0)
                {
                    // The connection lives only for this lookup and is disposed by await using
                    // when the block ends.
                    await using var crmCn = new Microsoft.Data.SqlClient.SqlConnection(_lorlerel.ConnectionString);
                    var folios = await crmCn.PedidoFacturaFoliosAsync(idsPedido);
                    // Quotes whose order is absent from the returned map keep FacturaFolio
                    // unchanged.
                    foreach (var c in resultado)
                        if (c.IdPedidoGenerado.HasValue && folios.TryGetValue(c.IdPedidoGenerado.Value, out var f))
                            c.FacturaFolio = f;
                }
            }
            catch { /* enriquecimiento best-effort */ }

            // Rows are returned even when enrichment failed, because the catch above swallows
            // every exception from the ERP step.
            return Json(new { ok = true, rows = resultado });
        }

        /// <summary>
        /// Returns only the repository's token for the same status filter and data scope the list
        /// uses, without any rows.
        /// </summary>
        [HttpGet("api/latido")]
        public async Task<IActionResult> Latido([FromQuery] string? estatus)
            => Json(new { ok = true, token = await _repo.LatidoAsync(estatus, User.DataScopeUser()) });

        /// <summary>
        /// JSON counterpart of Detalle, with the same scope-based visibility and 404 on a null
        /// result.
        /// </summary>
        [HttpGet("api/{id:int}")]
        public async Task<IActionResult> Get(int id)
        {
            var d = await _repo.GetDetalleAsync(id, User.DataScopeUser());
            if (d == null) return NotFound();
            return Json(new { ok = true, cotizacion = d });
        }

        /// <summary>
        /// Prospect search is limited by the user's data scope, the same scope Guardar later checks
        /// the chosen prospect against.
        /// </summary>
        [HttpGet("api/prospectos")]
        public async Task<IActionResult> Prospectos([FromQuery] string? q)
            => Json(new { ok = true, rows = await _repo.BuscarProspectosAsync(q, User.DataScopeUser()) });

        /// <summary>
        /// Catálogo de productos del ERP para la grid de cotización.
        /// Solo lectura del ERP: no crea ni modifica productos.
        /// </summary>
        [HttpGet("api/productos")]
        public async Task<IActionResult> Productos([FromQuery] string? q)
        {
            // An empty connection string means no company is selected; the reply keeps the success
            // shape (rows as an empty array) with ok=false and an error text.
            var cs = _lorlerel.ConnectionString;
            if (string.IsNullOrWhiteSpace(cs))
                return Json(new { ok = false, error = "No hay empresa activa.", rows = Array.Empty<object>() });
            try
            {
                await using var cn = new SqlConnection(cs);
                var productos = await cn.BuscarProductosCotizacionAsync(q);
                return Json(new { ok = true, rows = productos });
            }
            catch (Exception ex)
            {
                // Failures are logged and converted to ok=false with HTTP 200, so clients must
                // check ok rather than the status code.
                _log.LogWarning(ex, "Error al consultar productos para cotización");
                return Json(new { ok = false, error = "No se pudo consultar el catálogo de productos.", rows = Array.Empty<object>() });
            }
        }

        // --- Mapeo de productos ------------------------------------------------
        // Tabla cfg_ProductoMapeo en la base del CRM; del ERP solo se lee la semilla legacy.

        /// <summary>Normaliza una clave de mapeo (MAYÚSCULAS, sin espacios en los extremos).</summary>
        private static string NormClaveMapeo(string? s) => (s ?? "").Trim().ToUpperInvariant();

        /// <summary>¿Existe la tabla indicada en la base de la conexión? (INFORMATION_SCHEMA, case-insensitive).</summary>
        private static Task<bool> ExisteTablaAsync(System.Data.IDbConnection db, string tabla)
            => db.ExecuteScalarAsync<int>(
                "SELECT COUNT(1) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE='BASE TABLE' AND LOWER(TABLE_NAME)=LOWER(@t)",
                new { t = tabla }) .ContinueWith(t => t.Result > 0);

        /// <summary>GET /Crm/Cotizaciones/api/mapeo?claves=A|B — mapeos vigentes por clave (read-only).
        /// Si la tabla aún no existe, responde sin claves en vez de error 500.</summary>
        [HttpGet("api/mapeo")]
        public async Task<IActionResult> MapeoGet([FromQuery] string? claves)
        {
            // The whole lookup is wrapped so any database error becomes ok=false with empty rows
            // instead of an unhandled 500.
            try
            {
                // Both values are required: the company keys the CRM mappings and the connection
                // string is used for the legacy fallback.
                var cs = _lorlerel.ConnectionString; var empresa = _lorlerel.EmpresaActual;
                if (string.IsNullOrWhiteSpace(cs) || string.IsNullOrWhiteSpace(empresa))
                    return Json(new { ok = true, rows = Array.Empty<object>() });

                // Keys are split on '|', normalized by NormClaveMapeo and deduplicated after
                // normalization, so ' ab |AB' yields the single key 'AB'.
                var lista = (claves ?? "").Split('|', StringSplitOptions.RemoveEmptyEntries)
                    .Select(NormClaveMapeo).Where(s => s.Length > 0).Distinct().ToArray();
                // A query holding only separators or blanks returns no rows without opening either
                // database.
                if (lista.Length == 0) return Json(new { ok = true, rows = Array.Empty<object>() });

                var resultado = new List<MapeoRowDto>();
                // The CRM connection is disposed at the end of this block, before the ERP fallback
                // opens its own connection.
                using (var crmDb = _crmDb.OpenConnection())
                {
                    // The existence check lets the endpoint run against databases where
                    // cfg_ProductoMapeo has not been created yet.
                    if (await ExisteTablaAsync(crmDb, "cfg_ProductoMapeo"))
                    {
                        // CRM mappings are filtered by the current company and the normalized
                        // keys.
                        resultado.AddRange(await crmDb.BuscarMapeosAsync(empresa!, lista));
                    }
                    else
                    {
                        _log.LogInformation("cfg_ProductoMapeo ausente: se omite la consulta de mapeos.");
                    }
                }

                // Keys count as found only on an ordinal match, so a stored Clave that differs in
                // casing from the normalized key leaves that key in faltantes and sends it to the
                // legacy lookup.
                var faltantes = lista.Where(k => !resultado.Any(r => string.Equals(r.Clave, k, StringComparison.Ordinal))).ToArray();
                // The ERP is queried only for keys the CRM lacks, so a CRM mapping always takes
                // precedence over a legacy one.
                if (faltantes.Length > 0)
                {
                    await using var cn = new SqlConnection(cs);
                    // The connection is opened explicitly because the same open connection serves
                    // the existence check and the seed query.
                    await cn.OpenAsync();
                    if (await ExisteTablaAsync(cn, "comercilaes_ProductosCorrespondencias"))
                    {
                        // Legacy seed rows are appended after the CRM rows, and this call receives
                        // only the missing keys, not the company.
                        resultado.AddRange(await cn.BuscarSemillaLegacyAsync(faltantes));
                    }
                }

                return Json(new { ok = true, rows = resultado });
            }
            catch (Exception ex)
            {
                // Logged as an error, unlike the warnings elsewhere, because every expected
                // absence is already handled without throwing.
                _log.LogError(ex, "Error inesperado en MapeoGet");
                return Json(new { ok = false, error = "No se pudieron consultar los mapeos.", rows = Array.Empty<object>() });
            }
        }

        /// <summary>
        /// Body of POST api/mapeo: Clave is normalized before saving, ProductID must be positive,
        /// and Codigo and Nombre are passed through unchanged.
        /// </summary>
        public class MapeoProductoReq
        {
            public string? Clave { get; set; }
            public int ProductID { get; set; }
            public string? Codigo { get; set; }
            public string? Nombre { get; set; }
        }

        /// <summary>POST /Crm/Cotizaciones/api/mapeo — registra un mapeo. Solo Configuración CRM. No toca el ERP.
        /// Si la tabla destino aún no existe, responde error 503 controlado sin romper nada.</summary>
        [HttpPost("api/mapeo")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> MapeoSet([FromBody] MapeoProductoReq req)
        {
            // Writing mappings requires the configuration permission itself; without it the reply
            // is 403 with a JSON body rather than a bare Forbid().
            if (!User.TienePermiso("CrmConfiguracion.General"))
                return StatusCode(403, new { ok = false, error = "Se requiere Configuración CRM para editar mapeos." });

            // A missing body, blank key or non-positive product id is rejected before any database
            // access.
            if (req == null || string.IsNullOrWhiteSpace(req.Clave) || req.ProductID <= 0)
                return BadRequest(new { ok = false, error = "Mapeo inválido." });

            // Mappings are stored per company, so a save without an active company is refused.
            var empresa = _lorlerel.EmpresaActual;
            if (string.IsNullOrWhiteSpace(_lorlerel.ConnectionString) || string.IsNullOrWhiteSpace(empresa))
                return BadRequest(new { ok = false, error = "No hay empresa activa." });

            try
            {
                // The using declaration disposes the CRM connection when the try block exits, on
                // every return path.
                using var crmDb = _crmDb.OpenConnection();
                // When the table is missing the reply is 503 and nothing is written.
                if (!await ExisteTablaAsync(crmDb, "cfg_ProductoMapeo"))
                {
                    _log.LogInformation("Alta de mapeo omitida: cfg_ProductoMapeo aún no existe.");
                    return StatusCode(503, new { ok = false, error = "Este cache se habilitará tras ampliar cfg_ProductoMapeo." });
                }

                // The key is normalized the same way as in MapeoGet, so a later lookup with other
                // casing or surrounding spaces finds it; the acting user comes from Usuario().
                await crmDb.GuardarMapeoAsync(
                    empresa!, NormClaveMapeo(req.Clave), req.ProductID, req.Codigo, req.Nombre, Usuario());
                return Json(new { ok = true });
            }
            catch (Exception exDb)
            {
                // Any database error is reported as 400 with a generic message; details stay in
                // the log.
                _log.LogWarning(exDb, "No se pudo guardar el mapeo en cfg_ProductoMapeo");
                return BadRequest(new { ok = false, error = "No se pudo guardar el mapeo." });
            }
        }

        [HttpPost("api/guardar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Guardar([FromBody] CotizacionReq req)
        {
            // Both checks return 400 before any database access; an empty Partidas list is
            // rejected the same as a null one.
            if (req.IdProspecto <= 0)
                return BadRequest(new { ok = false, error = "Selecciona un prospecto." });
            if (req.Partidas == null || req.Partidas.Count == 0)
                return BadRequest(new { ok = false, error = "Agrega al menos una partida." });

            // Stays null for a new quote, which forces the prospect scope check below.
            int? prospectoActual = null;
            // The pattern treats null, zero and negative ids alike as a new quote.
            if (req.IdCotizacion is > 0)
            {
                // Ownership is checked before the quote is read, so a foreign quote gets 403
                // without revealing its status.
                if (!await PuedeVerAsync(req.IdCotizacion.Value))
                    return Forbid();

                var det = await _repo.GetDetalleAsync(req.IdCotizacion.Value, User.DataScopeUser());
                // A null detail gives an empty status string rather than an exception.
                var est = (det?.Cabecera?.Estatus ?? "").ToUpperInvariant();

                // Closed, accepted and pending-approval quotes are frozen; the accented literal
                // must match the stored status after ToUpperInvariant.
                if (est is "CERRADA" or "ACEPTADA" or "PENDIENTE APROBACIÓN")
                    return BadRequest(new { ok = false, error = $"No se puede modificar una cotización '{est}'. Créala como nueva." });

                // A quote already converted to an order cannot be edited even if its status would
                // allow it.
                if (det?.Cabecera?.IdPedidoGenerado is int idPedido && idPedido > 0)
                    return BadRequest(new { ok = false, error = $"La cotización ya generó el pedido #{idPedido}; no se puede modificar." });

                // Kept so that resaving with the same prospect does not require the prospect to be
                // inside the user's scope again.
                prospectoActual = det?.Cabecera?.IdProspecto;
            }

            // Un prospecto distinto al ya guardado debe estar dentro del alcance del usuario.
            if (prospectoActual != req.IdProspecto && !await _repo.ProspectoEsDeAsync(req.IdProspecto, User.DataScopeUser()))
                return Forbid();

            // Assigned only in the try; every other path out of the catch returns.
            int id;
            try
            {
                // The repository reports business-rule failures as InvalidOperationException,
                // whose message is returned to the client; any other exception propagates.
                id = await _repo.GuardarAsync(req, Usuario());
            }
            catch (InvalidOperationException ex)
            {
                return BadRequest(new { ok = false, error = ex.Message });
            }

            // The gate runs after the save, with DerivarDescuentoEfectivoAsync as its first step
            // so the stored effective discount is current when rules are evaluated; the result
            // tells the client whether the quote now awaits approval.
            var requirio = await GateAprobacionFailClosedAsync(id, () => DerivarDescuentoEfectivoAsync(id, req));
            return Json(new { ok = true, idCotizacion = id, pendienteAprobacion = requirio });
        }

        /// <summary>
        /// Gate de aprobación con fail-closed: evalúa reglas y, si aplica, marca la cotización
        /// 'Pendiente Aprobación'. Si la evaluación falla por error, NO deja la cotización como si
        /// hubiera pasado el gate: la deja en 'Pendiente Aprobación' (requiere intervención manual).
        /// Devuelve true si se marcó en pendiente aprobación.
        /// </summary>
        private async Task<bool> GateAprobacionFailClosedAsync(int idCotizacion, Func<Task>? antes = null)
        {
            // The optional step runs inside the same try, so a failure while deriving the discount
            // also lands in the fail-closed branch.
            try
            {
                if (antes != null)
                    await antes();
                // On success the service's answer is returned unchanged: true when it marked the
                // quote pending approval.
                return await _avanzado.AplicarGateAprobacionAsync(idCotizacion);
            }
            catch (Exception ex)
            {
                // Fail-closed: no se garantiza el pase; se marca para revisión manual.
                _log.LogWarning(ex, "Fallo al evaluar el gate de aprobación de la cotización {Id}; se deja en Pendiente Aprobación.", idCotizacion);
                // Marking is itself guarded; if it also fails, the second error is only logged.
                try { await _repo.MarcarPendienteAprobacionAsync(idCotizacion); }
                catch (Exception ex2) { _log.LogWarning(ex2, "No se pudo marcar la cotización {Id} como Pendiente Aprobación tras el fallo.", idCotizacion); }
                // Always true on failure, so every caller reports the quote as pending approval.
                return true;
            }
        }

        /// <summary>
        /// Deriva el descuento efectivo de la cotización (el mayor entre el mínimo indicado, el de
        /// cada partida y el implícito frente al precio de lista) y lo persiste en la cabecera.
        /// </summary>
        private async Task DerivarDescuentoEfectivoAsync(int idCotizacion, CotizacionReq req, decimal minimoPorcentaje = 0m)
        {
            // The optional floor is clamped to 0–100, so 120 becomes 100 and -5 becomes 0.
            decimal porcentaje = minimoPorcentaje <= 0m ? 0m : (minimoPorcentaje > 100m ? 100m : minimoPorcentaje);

            // Each line discount goes through FraccionDescuento, so 15 and 0.15 both count as 15%.
            foreach (var p in req.Partidas)
            {
                var d = FraccionDescuento(p.DescuentoPorcentaje) * 100m;
                if (d > porcentaje) porcentaje = d;
            }

            // Basado en la lista de precios del catálogo maestro: un precio por debajo del de
            // lista cuenta como descuento efectivo, aunque nadie haya capturado el campo Desc. %.
            // Best-effort: si LORLEREL no está mapeada o las partidas no tienen ProductID, no
            // aporta nada y se sigue con el descuento por partida ya calculado arriba.
            try
            {
                // Only lines with a product id, a positive price and a positive quantity can be
                // compared with the list price; the rest were already counted above through their
                // own discount.
                var partidas = req.Partidas
                    .Where(p => p.ProductID is > 0 && p.PrecioUnitario > 0 && p.Cantidad > 0)
                    .ToList();
                // The ERP is consulted only when at least one line qualifies.
                var cs = partidas.Count > 0 ? _lorlerel.ConnectionString : null;
                if (!string.IsNullOrWhiteSpace(cs))
                {
                    // Ids are deduplicated so a product repeated on several lines is priced once.
                    var ids = partidas.Select(p => p.ProductID!.Value).Distinct().ToArray();
                    await using var cn = new SqlConnection(cs);
                    var precios = await cn.ConsultarPreciosListaMaestroMapAsync(ids);
                    foreach (var p in partidas)
                    {
                        // Products with no list price or a non-positive one are skipped, which
                        // also avoids dividing by zero below.
                        if (!precios.TryGetValue(p.ProductID!.Value, out var lista) || lista <= 0) continue;
                        // Example: 10 units at 90 with a 5% line discount give 10 × 90 × 0.95 =
                        // 855; a list price of 100 gives 1000, and the effective discount becomes
                        // (1000 − 855) / 1000 × 100 = 14.5%.
                        var subtotalCapturado = p.Cantidad * p.PrecioUnitario * (1m - FraccionDescuento(p.DescuentoPorcentaje));
                        var subtotalLista = p.Cantidad * lista;
                        // Lines at or above list price add nothing, so this step never lowers or
                        // negates the discount.
                        if (subtotalCapturado < subtotalLista)
                        {
                            var d = (subtotalLista - subtotalCapturado) / subtotalLista * 100m;
                            if (d > porcentaje) porcentaje = d;
                        }
                    }
                }
            }
            catch
            {
                // El cálculo automático es complementario; si LORLEREL no responde, no debe romper el guardado.
            }

            // Rounded to two decimals with Math.Round's default banker's rounding, e.g. 33.3333 is
            // stored as 33.33.
            await _avanzado.SetDescuentoEfectivoAsync(idCotizacion, Math.Round(porcentaje, 2));
        }

        [HttpPost("api/{id:int}/estatus")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> CambiarEstatus(int id, [FromBody] CambioEtapaReq req)
        {
            // A blank status is rejected before the ownership check.
            if (string.IsNullOrWhiteSpace(req.NuevoEstatus))
                return BadRequest(new { ok = false, error = "Estatus inválido." });

            // ⛔ Aprobar/Rechazar quedan fuera de este flujo genérico: si entran por aquí se saltarían el permiso de aprobación y el motor de automatización
            if (!await PuedeVerAsync(id))
                return Forbid();

            // Despite its name the variable holds the trimmed, upper-cased status, e.g. ' enviada
            // ' becomes 'ENVIADA'.
            var nuevoEstatusLower = req.NuevoEstatus.Trim().ToUpperInvariant();

            // Only sending and cancelling go through this endpoint; every other target status is
            // refused here.
            if (nuevoEstatusLower is not "ENVIADA" and not "CANCELADA")
                return BadRequest(new { ok = false, error = "Usa los endpoints específicos para aprobar o rechazar cotizaciones por el gate avanzado." });
            
            var cabeceraActual = await _repo.GetDetalleAsync(id, User.DataScopeUser());
            // A quote waiting for approval is sent only through the approve endpoint, and can only
            // be cancelled here by someone with the approvals permission.
            if (string.Equals(cabeceraActual?.Cabecera?.Estatus, "PENDIENTE APROBACIÓN", StringComparison.OrdinalIgnoreCase)
                && nuevoEstatusLower == "ENVIADA")
                return BadRequest(new { ok = false, error = "Usa los endpoints específicos para aprobar o rechazar cotizaciones por el gate avanzado." });
            if (string.Equals(cabeceraActual?.Cabecera?.Estatus, "PENDIENTE APROBACIÓN", StringComparison.OrdinalIgnoreCase)
                && !User.TienePermiso("CRM.Aprobaciones"))
                return Forbid();

            // The upper-cased status is what gets passed; the repository returns 0 when it rejects
            // the transition, and any other value counts as success.
            int rv = await _repo.CambiarEstatusAsync(id, nuevoEstatusLower);
            if (rv == 0)
                return BadRequest(new { ok = false, error = "Transición de estatus no válida." });

            return Json(new { ok = true });
        }

        [HttpPost("api/{id:int}/eliminar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Eliminar(int id)
        {
            // Ownership is checked before the order check, so a foreign quote gets 403 even if it
            // has an order.
            if (!await PuedeVerAsync(id))
                return Forbid();

            // ⚠️ Una cotización que ya generó pedido no se puede eliminar.
            var det = await _repo.GetDetalleAsync(id, User.DataScopeUser());
            // A quote linked to an order is kept; the reply names the order number.
            if (det?.Cabecera?.IdPedidoGenerado is int idPedido && idPedido > 0)
                return BadRequest(new { ok = false, error = $"No se puede eliminar: la cotización ya generó un pedido (#{idPedido})." });

            try
            {
                // The data scope is passed as well, and repository rule failures come back as
                // InvalidOperationException with a user-facing message.
                await _repo.EliminarAsync(id, User.DataScopeUser());
                return Json(new { ok = true });
            }
            catch (InvalidOperationException ex)
            {
                return BadRequest(new { ok = false, error = ex.Message });
            }
        }

        /// <summary>
        /// regenerar is passed straight to the service, and its InvalidOperationException messages
        /// are returned as 400.
        /// </summary>
        [HttpPost("api/{id:int}/link-publico")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GenerarLinkPublico(int id, [FromQuery] bool regenerar = false)
        {
            if (!await PuedeVerAsync(id))
                return Forbid();

            try
            {
                var dto = await _avanzado.GenerarLinkPublicoAsync(id, regenerar);
                return Json(new { ok = true, link = dto });
            }
            catch (InvalidOperationException ex)
            {
                return BadRequest(new { ok = false, error = ex.Message });
            }
        }

        /// <summary>
        /// Email overrides the prospect's stored address when present; Mensaje is an optional note
        /// added to both the HTML and text bodies.
        /// </summary>
        public class EnviarCotizacionCorreoReq
        {
            public string? Email { get; set; }
            public string? Mensaje { get; set; }
        }

        /// <summary>
        /// Sends only to the owner or view-all users, and the recipient must contain '@' after the
        /// fallback to the prospect's address.
        /// </summary>
        [HttpPost("api/{id:int}/enviar-correo")]
        [ValidateAntiForgeryToken]
        /// <summary>
        /// POST api/{id}/enviar-correo: encola un email transaccional con el link público de la
        /// cotización vía la outbox de notificaciones. Usa el correo indicado en la solicitud o,
        /// si no viene, el registrado del prospecto. Genera el link público si no existe todavía.
        /// </summary>
        public async Task<IActionResult> EnviarPorCorreo(
            int id,
            [FromBody] EnviarCotizacionCorreoReq req,
            [FromServices] IOutboxService outbox,
            [FromServices] ICrmDbContext crmDb,
            [FromServices] IConfiguration cfg)
        {
            if (!await PuedeVerAsync(id))
                return Forbid();

            // The send data is read through a CRM connection injected per request, which is
            // disposed before any further work.
            CotizacionesDatos.InfoEnvio info;
            using (var db = crmDb.OpenConnection())
            {
                info = await db.ObtenerInfoEnvioAsync(id);
            }
            // A missing quote yields 404 with a fixed error code rather than a sentence.
            if (info == null) return NotFound(new { ok = false, error = "CotizacionNoEncontrada" });

            // Without a web folio the subject and bodies use '#' plus the id, e.g. '#42'.
            var folioPlano = info.FolioWeb ?? ("#" + id);
            var nombrePlano = (info.Nombre ?? "").Trim();

            // A blank requested address falls back to the prospect's stored one.
            var destino = (req?.Email ?? "").Trim();
            if (string.IsNullOrWhiteSpace(destino))
                destino = (info.Correo ?? "").Trim();
            // Only the presence of '@' is checked; anything stricter is left to the outbox.
            if (string.IsNullOrWhiteSpace(destino) || !destino.Contains('@'))
                return BadRequest(new { ok = false, error = "Indica un correo válido para el cliente." });

            LinkPublicoCotizacionDto linkDto;
            // regenerar: false so emailing reuses an existing link instead of invalidating one
            // already shared.
            try { linkDto = await _avanzado.GenerarLinkPublicoAsync(id, regenerar: false); }
            catch (InvalidOperationException ex) { return BadRequest(new { ok = false, error = ex.Message }); }

            // The link's relative UrlPublica is appended to the current origin with its trailing
            // slash removed, so an origin ending in '/' does not produce a double slash.
            var urlPublica = ObtenerMisLinks.OriginActual(Request, cfg).TrimEnd('/') + linkDto.UrlPublica;

            // Every stored or user-supplied value is HTML-encoded before going into the HTML body;
            // the plain-text body below uses the unencoded values.
            var nombre = WebUtility.HtmlEncode(nombrePlano);
            var folio = WebUtility.HtmlEncode(folioPlano);
            var url = WebUtility.HtmlEncode(urlPublica);
            var mensaje = WebUtility.HtmlEncode((req?.Mensaje ?? "").Trim());
            // The note paragraph is added only when the note is not blank.
            var bloqueMensaje = string.IsNullOrWhiteSpace(mensaje)
                ? ""
                : $"<p style=\"font-family:Arial,Helvetica,sans-serif;font-size:14px\">{mensaje}</p>";
            // The greeting is omitted from the HTML when there is no name, while the plain-text
            // body always starts with it.
            var saludo = string.IsNullOrWhiteSpace(nombre) ? "" : $"<p>Hola {nombre},</p>";

            var cuerpoHtml =
                $"<div style=\"font-family:Arial,Helvetica,sans-serif\">" +
                saludo +
                $"<p>Te compartimos tu cotización <b>{folio}</b>.</p>" +
                bloqueMensaje +
                $"<p>Puedes revisarla en tu portal personal en el siguiente enlace:</p>" +
                $"<p><a href=\"{url}\">{url}</a></p>" +
                $"<p style=\"font-size:12px;color:#64748b\">Este enlace es personal e intransferible.</p>" +
                $"</div>";

            // The note is appended only when present and is trimmed the same way as in the HTML
            // version.
            var texto = $"Hola {nombrePlano},\n\nTe compartimos tu cotización {folioPlano}.\n\nRevísala en tu portal personal: {urlPublica}" +
                        (string.IsNullOrWhiteSpace(req?.Mensaje) ? "" : "\n\n" + req!.Mensaje!.Trim());

            // The action only queues the message and returns the id the outbox gives back; it does
            // not wait for delivery.
            var resultadoEnvio = await outbox.EncolarEmailAsync(new EncolarEmailRequest
            {
                Destinatario = destino,
                Asunto = $"Cotización {folioPlano}",
                CuerpoHtml = cuerpoHtml,
                CuerpoTexto = texto,
                IdProspecto = info.IdProspecto
            }, Usuario());

            return Json(new { ok = true, destinatario = destino, idMensaje = resultadoEnvio });
        }

        /// <summary>
        /// Rate-limited because rendering a document is costly.
        /// </summary>
        [HttpGet("api/{id:int}/pdf")]
        [EnableRateLimiting("HeavyOpPolicy")]
        public async Task<IActionResult> Pdf(int id)
        {
            if (!await PuedeVerAsync(id))
                return Forbid();

            // When no PDF bytes come back, the same document is rendered as HTML with the
            // request's CSP nonce, so inline content can satisfy the page's content security
            // policy.
            var pdf = await _pdf.GenerarPdfAsync(id);
            if (pdf != null)
                return File(pdf, "application/pdf", $"Cotizacion_{id}.pdf");

            var html = await _pdf.RenderHtmlAsync(id, true, null, HttpContext.Items["CspNonce"] as string, false);
            // 404 only when neither the PDF nor the HTML could be produced.
            if (html == null) return NotFound();
            return Content(html, "text/html; charset=utf-8");
        }

        [HttpGet("api/{id:int}/preview")]
        public async Task<IActionResult> Preview(int id)
        {
            if (!await PuedeVerAsync(id))
                return Forbid();

            // Same renderer as the PDF fallback, differing only in the second argument.
            var html = await _pdf.RenderHtmlAsync(id, false, null, HttpContext.Items["CspNonce"] as string, false);
            if (html == null) return NotFound();
            return Content(html, "text/html; charset=utf-8");
        }

        [HttpPost("api/unificar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Unificar([FromBody] UnificarCotizacionesReq req)
        {
            // A null body or non-positive destination is rejected before any permission lookup.
            if (req == null || req.IdCotizacionDestino <= 0)
                return BadRequest(new { ok = false, error = "Cotización destino inválida." });

            // ⛔ BLINDAJE: se exige acceso a la cotización destino y a cada origen.
            if (!await PuedeVerAsync(req.IdCotizacionDestino))
                return Forbid();

            // The first inaccessible origin ends the request with 403; a null list is treated as
            // empty.
            foreach (var origen in (req.IdsOrigen ?? new List<int>()))
            {
                if (!await PuedeVerAsync(origen))
                    return Forbid();
            }

            // ⛔ Fail-closed: todas deben existir, ser del mismo prospecto, estar en estatus 'Enviada'
            // y no tener pedido enlazado. Se valida aquí para devolver 400 controlado en vez de un 500.
            List<int> idsStaging = new List<int> { req.IdCotizacionDestino };
            // Destination first, then the origins; duplicates are not removed, so a repeated id is
            // simply validated twice.
            idsStaging.AddRange(req.IdsOrigen ?? new List<int>());
            // Takes the prospect of the first quote found, the destination, and every later quote
            // must match it.
            int? prospecto = null;
            foreach (var idStaging in idsStaging)
            {
                var det = await _repo.GetDetalleAsync(idStaging, User.DataScopeUser());
                // Missing quotes and those outside the data scope both come back null and are
                // reported as not found.
                if (det?.Cabecera == null)
                {
                    return BadRequest(new { ok = false, error = $"No se encontró la cotización #{idStaging}." });
                }
                var cab = det.Cabecera;
                if (prospecto == null) prospecto = cab.IdProspecto;
                else if (cab.IdProspecto != prospecto)
                {
                    return BadRequest(new { ok = false, error = "Todas las cotizaciones deben ser del mismo prospecto." });
                }
                var est = (cab.Estatus ?? "").Trim().ToUpperInvariant();
                // Only quotes already sent can be merged; drafts, accepted or pending ones stop
                // the whole merge.
                if (est is not "ENVIADA")
                {
                    return BadRequest(new { ok = false, error =
                        $"La cotización '{cab.FolioWeb ?? ("#" + idStaging)}' está en '{est}' y no se puede mezclar." });
                }
                // A quote linked to an order stops the merge as well, naming its folio and order.
                if (cab.IdPedidoGenerado.HasValue && cab.IdPedidoGenerado > 0)
                {
                    return BadRequest(new { ok = false, error =
                        $"La cotización '{cab.FolioWeb ?? ("#" + idStaging)}' ya tiene un pedido generado (#{cab.IdPedidoGenerado})." });
                }
            }

            int nuevoId;
            try
            {
                // The service's ArgumentException messages are returned as 400 to the client.
                nuevoId = await _avanzado.UnificarAsync(req, Usuario());
            }
            catch (ArgumentException ex)
            {
                return BadRequest(new { ok = false, error = ex.Message });
            }

            // 🛡️ La destino absorbe los orígenes y su total crece: se marca el gate pendiente y se
            // reevalúa la aprobación. Fail-closed igual que el guardado manual.
            try { await _repo.MarcarGatePendienteAsync(nuevoId); }
            catch (Exception ex) { _log.LogWarning(ex, "No se pudo marcar el gate pendiente tras unificar en la cotización {Id}.", nuevoId); }
            // Called without a first step, so unlike Guardar the effective discount is not derived
            // again before the rules run.
            var requirio = await GateAprobacionFailClosedAsync(nuevoId);

            return Json(new { ok = true, idCotizacion = nuevoId, pendienteAprobacion = requirio });
        }

        [HttpGet("api/{id:int}/versiones")]
        public async Task<IActionResult> ListarVersiones(int id)
        {
            if (!await PuedeVerAsync(id))
                return Forbid();

            // Returns the service's list as is, after the ownership check on the given id.
            var versiones = await _avanzado.ListarVersionesAsync(id);
            return Json(new { ok = true, versiones });
        }

        [HttpPost("api/{id:int}/nueva-version")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> CrearNuevaVersion(int id, [FromBody] CrearVersionReq req)
        {
            if (!await PuedeVerAsync(id))
                return Forbid();

            int nuevoId;
            try
            {
                // A null body is replaced by a default request, so the version is created with
                // default options.
                nuevoId = await _avanzado.CrearNuevaVersionAsync(id, req ?? new CrearVersionReq(), Usuario());
            }
            catch (InvalidOperationException ex)
            {
                // Business-rule failures keep their message.
                return BadRequest(new { ok = false, error = ex.Message });
            }
            catch (ArgumentException)
            {
                // Argument failures are all reported with the same fixed code.
                return BadRequest(new { ok = false, error = "CotizacionNoEncontrada" });
            }

            // 🛡️ La nueva versión NO debe dejar el nuevo total sin control:
            // se deriva su descuento efectivo y se re-evalúa el gate (fail-closed).
            try { await _repo.MarcarGatePendienteAsync(nuevoId); }
            catch (Exception ex) { _log.LogWarning(ex, "No se pudo marcar el gate pendiente de la nueva versión {NuevoId}.", nuevoId); }
            // The first step reloads the new version's lines and rebuilds a CotizacionReq with
            // just the fields DerivarDescuentoEfectivoAsync reads; the requested new discount
            // becomes the minimum.
            var requirio = await GateAprobacionFailClosedAsync(nuevoId, async () =>
            {
                // Read with a null scope, since access was already checked on the source quote.
                var det = await _repo.GetDetalleAsync(nuevoId, null);
                // If the version cannot be read, the gate still runs without updating the
                // discount.
                if (det == null) return;
                await DerivarDescuentoEfectivoAsync(nuevoId, new CotizacionReq
                {
                    Partidas = det.Partidas.Select(p => new CotizacionPartidaReq
                    {
                        ProductID = p.ProductID,
                        Cantidad = p.Cantidad,
                        PrecioUnitario = p.PrecioUnitario,
                        DescuentoPorcentaje = p.DescuentoPorcentaje
                    }).ToList()
                }, req?.NuevoDescuentoPorcentaje ?? 0m);
            });

            return Json(new { ok = true, idCotizacion = nuevoId, pendienteAprobacion = requirio });
        }

        [HttpGet("api/reglas-aprobacion")]
        public async Task<IActionResult> ListarReglas()
        {
            // Lists all approval rules without a per-quote check; only the class-level
            // authorization applies.
            var reglas = await _avanzado.ListarReglasAprobacionAsync();
            return Json(new { ok = true, reglas });
        }

        [HttpGet("api/{id:int}/evaluar-aprobacion")]
        public async Task<IActionResult> EvaluarAprobacion(int id)
        {
            if (!await PuedeVerAsync(id))
                return Forbid();

            // Returns the service's evaluation as a tuple of whether approval is required, the
            // approver and the reason.
            var (requiere, aprobador, razon) = await _avanzado.EvaluarAprobacionAsync(id);
            return Json(new { ok = true, requiere, aprobador, razon });
        }

        [HttpPost("api/{id:int}/aprobar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Aprobar(int id, [FromBody] AprobarCotizacionReq req, [FromServices] EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion.IAutomationEngineService? engine = null)
        {
            // ⛔ Aprobar y rechazar exigen el permiso de aprobación de cotizaciones.

            if (!User.TienePermiso("CRM.Cotizaciones_Aprobar"))
                return Forbid();

            // Exceptions from AprobarAsync propagate, so no automation fires when approval fails.
            await _avanzado.AprobarAsync(id, Usuario(), req?.Comentario);
            // Dispara las automatizaciones de aprobación sin esperar su resultado.
            if (engine != null)
                _ = engine.EvaluarTriggerAsync(
                    EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion.AutomationTrigger.CotizacionAprobada,
                    new Dictionary<string, object?> { ["CotizacionId"] = id, ["UsuarioActor"] = Usuario(), ["Comentario"] = req?.Comentario ?? "",
                        ["Entidad"] = "Cotizacion", ["EntidadId"] = id },
                    null, null);
            // The response does not wait for the automations, and their errors never reach it.
            return Json(new { ok = true });
        }

        [HttpPost("api/{id:int}/rechazar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Rechazar(int id, [FromBody] AprobarCotizacionReq req, [FromServices] EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion.IAutomationEngineService? engine = null)
        {
            // ⛔ Aprobar y rechazar exigen el permiso de aprobación de cotizaciones.

            if (!User.TienePermiso("CRM.Cotizaciones_Aprobar"))
                return Forbid();

            // A false result stops before any automation and returns 400.
            bool rechazada = await _avanzado.RechazarAsync(id, Usuario(), req?.Comentario);
            if (!rechazada)
                return BadRequest(new { ok = false, error = "No se pudo rechazar la cotización." });
            // Fire-and-forget like in Aprobar: the task is discarded, so automation errors do not
            // affect the response.
            if (engine != null)
                _ = engine.EvaluarTriggerAsync(
                    EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion.AutomationTrigger.CotizacionRechazada,
                    new Dictionary<string, object?> { ["CotizacionId"] = id, ["UsuarioActor"] = Usuario(), ["Comentario"] = req?.Comentario ?? "",
                        ["Entidad"] = "Cotizacion", ["EntidadId"] = id },
                    null, null);
            return Json(new { ok = true });
        }

        [HttpPost("api/{id:int}/aceptar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Aceptar(int id)
        {
            // Acceptance requires ownership or the view-all permission.
            if (!await PuedeVerAsync(id))
                return Forbid();

            var det = await _repo.GetDetalleAsync(id, User.DataScopeUser());
            // A missing quote yields an empty status, which then fails the 'ENVIADA' check with a
            // 400.
            var est = (det?.Cabecera?.Estatus ?? "").ToUpperInvariant();
            // Checked before the general status check so the client gets the specific
            // pending-approval message.
            if (est is "PENDIENTE APROBACIÓN")
                return BadRequest(new { ok = false, error = "La cotización está pendiente de aprobación." });
            if (est is not "ENVIADA")
                return BadRequest(new { ok = false, error = $"No se puede aceptar una cotización en estatus ({est})." });

            // 📌 La vigencia se cuenta desde la fecha de creación (FechaCreacion);
            // si el día actual es posterior a ella + días de vigencia, se bloquea la aceptación.
            var cab = det!.Cabecera;
            // Example: created on day D with VigenciaDias 15, the quote can be accepted through
            // D+15 and is blocked from D+16; zero or negative validity never expires.
            if (cab.VigenciaDias > 0 && cab.FechaCreacion.Date.AddDays(cab.VigenciaDias) < DateTime.Today)
                return BadRequest(new { ok = false, error = "La cotización está vencida." });

            // A null return means the quote was not accepted; the next two checks distinguish the
            // cause.
            var idProspecto = await _repo.AceptarAsync(id);

            // 🚧 Si no se aceptó porque quedó pendiente de aprobación, se evalúa el gate
            // (fail-closed) y se informa que requiere aprobación.
            if (!idProspecto.HasValue && await _repo.AprobacionPendienteAsync(id))
            {
                // The gate's result is ignored here; the reply is always 400 pending approval.
                await GateAprobacionFailClosedAsync(id);
                return BadRequest(new { ok = false, error = "La cotización está pendiente de aprobación." });
            }

            // Any other refusal is reported generically.
            if (!idProspecto.HasValue)
                return BadRequest(new { ok = false, error = "No se pudo aceptar la cotización." });

            // 🧩 Cotización 'Aceptada' → propaga el estatus al pipeline del prospecto.
            // No-fatal: la aceptación no cambia si el pipeline falla.
            try
            {
                // Runs only after acceptance is stored, passing the prospect id returned by
                // AceptarAsync.
                await _pipeline.CambiarEtapaAsync(idProspecto.Value, AccionPipeline.CotizacionAceptada, Usuario(), null, false, false, true);
            }
            catch
            {
                // La aceptación ya fue persistida; el descuadre del pipeline
                // no debe romper la operación (se reflejará al siguiente cambio).
            }

            // The prospect id is returned so the client can follow the pipeline change.
            return Json(new { ok = true, idProspecto });
        }

        /// <summary>
        /// Body of POST api/{id}/plantilla; a null or missing IdPlantilla clears the template.
        /// </summary>
        public class FijarPlantillaReq
        {
            public int? IdPlantilla { get; set; }
        }

        [HttpPost("api/{id:int}/plantilla")]
        [ValidateAntiForgeryToken]
        /// <summary>
        /// POST api/{id}/plantilla: fija la plantilla de presentación (PDF/HTML) con la que se
        /// genera el documento final. IdPlantilla=null la quita y se vuelve a usar la default.
        /// </summary>
        public async Task<IActionResult> FijarPlantilla(int id, [FromBody] FijarPlantillaReq req)
        {
            if (!await PuedeVerAsync(id))
                return Forbid();

            // The data scope is passed as well, so the repository applies it on top of the
            // ownership check above.
            await _repo.SetPlantillaAsync(id, req?.IdPlantilla, User.DataScopeUser());
            return Json(new { ok = true });
        }

        [HttpPost("api/{id:int}/generar-pedido")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GenerarPedido(int id, [FromServices] ICotizacionPedidoService pedidoSvc)
        {
            if (!await PuedeVerAsync(id))
                return Forbid();

            // The service result is relayed with HTTP 200 even when Ok is false; NecesitaVincular
            // is forwarded as is.
            var result = await pedidoSvc.GenerarPedidoAsync(id, Usuario());
            return Json(new { ok = result.Ok, idPedido = result.IdPedido, error = result.Error, necesitaVincular = result.NecesitaVincular });
        }

        [HttpGet("api/{id:int}/traza-fiscal")]
        public async Task<IActionResult> TrazaFiscal(int id, [FromServices] ICotizacionPedidoService pedidoSvc)
        {
            if (!await PuedeVerAsync(id))
                return Forbid();

            // The trace object is serialized directly without the ok wrapper the other endpoints
            // use.
            var traza = await pedidoSvc.GetTrazaFiscalAsync(id);
            return Json(traza);
        }

        /// <summary>Convierte un descuento (porcentaje o fracción) a fracción entre 0 y 1.</summary>
        internal static decimal FraccionDescuento(decimal d)
        {
            // Values above 1 are read as percentages: 15 becomes 0.15 and 0.15 stays; exactly 1
            // stays 1, i.e. 100%.
            d = d > 1m ? d / 100m : d;
            // Negative discounts count as none.
            if (d < 0m) return 0m;
            // After division anything still above 1, e.g. 150 → 1.5, is capped at a full discount.
            return d > 1m ? 1m : d;
        }
    }
}
