/*
 * Serves the warehouse page and a JSON API for stock, transfers between branches, the inventory
 * lock trigger, physical count injection and closing, and count history. Reads and writes go
 * straight to the inventory and catalog repositories, while trigger, count and closing operations
 * go through the inventory service. Branch-scoped actions share one rule: a missing or
 * non-positive sucursalId falls back to the user's own branch claim, and a positive one must pass
 * IsSucursalAutorizadaAsync. That check lets admin roles through and otherwise uses a per-user set
 * of allowed branches, cached for 30 seconds in the injected memory cache.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using EnlaceComercialPro.Repositories;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Configuration;
using Microsoft.Data.SqlClient;
using Dapper;

namespace EnlaceComercialPro.Controllers
{
    /// <summary>
    /// Every action requires an authenticated user and must also pass the RequiresModule check with
    /// the two module codes shown; all routes are prefixed with "Almacen".
    /// </summary>
    [Authorize]
    [RequiresModule("MOD_INVENTARIOS", "MOD_COMERCIAL")]
    [Route("Almacen")]
    public class AlmacenController : Controller
    {
        /// <summary>
        /// Repositories handle plain reads and writes, and the service handles the multi-step
        /// trigger and inventory workflows.
        /// </summary>
        private readonly IInventoryRepository _inventoryRepo;
        private readonly ICatalogRepository _catalogRepo;
        private readonly IInventoryService _inventoryService;
        private readonly IConfiguration _config;
        /// <summary>
        /// Used only by IsSucursalAutorizadaAsync, where it holds each user's allowed branch ids.
        /// </summary>
        private readonly Microsoft.Extensions.Caching.Memory.IMemoryCache _cache;

        public AlmacenController(
            IInventoryRepository inventoryRepo,
            ICatalogRepository catalogRepo,
            IInventoryService inventoryService,
            IConfiguration config,
            Microsoft.Extensions.Caching.Memory.IMemoryCache cache)
        {
            _inventoryRepo = inventoryRepo;
            _catalogRepo = catalogRepo;
            _inventoryService = inventoryService;
            _config = config;
            _cache = cache;
        }

        [HttpGet("")]
        public IActionResult Index()
        {
            ViewData["MenuActivo"] = "Almacenes";
            // The raw claim string is passed to the view without parsing, so a non-numeric or zero
            // claim reaches the view unchanged, unlike GetSucursalIdFromClaim, which turns those
            // into 1.
            ViewData["SucursalIdDefault"] = User.FindFirst("SucursalId")?.Value ?? "1";
            return View();
        }

        [HttpGet("api/inventario")]
        public async Task<IActionResult> GetInventario()
        {
            var inventario = await _inventoryRepo.GetInventarioGlobalAsync();
            return Ok(inventario);
        }

        [HttpGet("api/lista")]
        public async Task<IActionResult> GetAlmacenes()
        {
            // Se devuelve el array directo para consistencia
            var almacenes = await _catalogRepo.GetAlmacenesGlobalAsync();
            return Ok(almacenes);
        }

        /// <summary>GET /Almacen/api/traspasos?sucursalId=1&comoDestino=true</summary>
        [HttpGet("api/traspasos")]
        public async Task<IActionResult> GetTraspasos(int sucursalId, bool comoDestino = true)
        {
            // Zero or negative means "my own branch": with sucursalId=0 and a claim of "5" the
            // query uses 5 without an authorization check, while an explicit positive id that
            // fails authorization returns 403.
            if (sucursalId <= 0)
                sucursalId = GetSucursalIdFromClaim();
            else if (!await IsSucursalAutorizadaAsync(sucursalId))
                return Forbid();
            try
            {
                var traspasos = await _inventoryRepo.GetTraspasosAsync(sucursalId, comoDestino);
                return Ok(traspasos);
            }
            catch
            {
                // Any repository exception becomes a 200 with an empty list, so callers see a
                // failure the same way as a branch with no transfers.
                return Ok(new System.Collections.Generic.List<object>());
            }
        }

        /// <summary>GET /Almacen/api/traspasos/{id}</summary>
        [HttpGet("api/traspasos/{id}")]
        public async Task<IActionResult> GetTraspasoDetalle(int id)
        {
            var trp = await _inventoryRepo.GetTraspasoDetalleAsync(id);
            return Ok(trp);
        }

        /// <summary>POST /Almacen/api/traspasos/crear</summary>
        [HttpPost("api/traspasos/crear")]
        public async Task<IActionResult> CrearTraspaso([FromBody] POS_Traspaso traspaso)
        {
            var newId = await _inventoryRepo.CrearTraspasoAsync(traspaso);
            return Ok(new { success = true, id = newId });
        }

        /// <summary>GET /Almacen/api/productos/busqueda?query=texto</summary>
        [HttpGet("api/productos/busqueda")]
        public async Task<IActionResult> BuscarProductos(string query)
        {
            // Blank or one-character queries return an empty array without touching the
            // repository: "a" gives [], and "ab" is searched.
            if (string.IsNullOrWhiteSpace(query) || query.Length < 2) return Ok(Array.Empty<object>());
            var productos = await _catalogRepo.BuscarProductosAsync(query);
            return Ok(productos);
        }

        [HttpPost("api/traspasos/actualizar-estado")]
        public async Task<IActionResult> ActualizarEstado([FromBody] System.Text.Json.JsonElement data)
        {
            // Se recibe: { id, estado, detalles: [{productoId, cantidad}] }; el usuario se toma de la sesión
            int id = data.GetProperty("id").GetInt32();
            // GetProperty throws when "id" or "estado" is absent, and GetInt32 throws when id is
            // not a number; neither is caught in this action.
            var estado = data.GetProperty("estado").GetString();
            // The name comes from the authenticated identity, and "Admin" is recorded only when
            // the identity has no name.
            var usuario = User.Identity?.Name ?? "Admin";
            System.Collections.Generic.List<EnlaceComercialPro.Models.POS_TraspasoDetalle> detalles = null;
            if (data.TryGetProperty("detalles", out var detProp))
            {
                // "detalles" is optional; when the property is absent, null is passed on to the
                // repository.
                detalles = System.Text.Json.JsonSerializer.Deserialize<System.Collections.Generic.List<EnlaceComercialPro.Models.POS_TraspasoDetalle>>(detProp.GetRawText());
            }
            // The response's success flag is exactly the repository's boolean, with no separate
            // error message.
            var ok = await _inventoryRepo.ActualizarEstadoTraspasoAsync(id, estado, usuario, detalles);
            return Ok(new { success = ok });
        }

        [HttpGet("api/movimientos")]
        public async Task<IActionResult> GetMovimientos()
        {
            try
            {
                var rows = await _inventoryRepo.GetMovimientosAlmacenAsync();
                return Ok(rows);
            }
            catch (Exception ex)
            {
                // Exceptions are reported as 500 with the exception message in "error".
                return StatusCode(500, new { error = ex.Message });
            }
        }

        [HttpGet("api/trigger-status")]
        public async Task<IActionResult> GetTriggerStatus([FromQuery] int sucursalId = 0)
        {
            if (sucursalId <= 0)
                sucursalId = GetSucursalIdFromClaim();
            else if (!await IsSucursalAutorizadaAsync(sucursalId))
                return Forbid();
            // Uses the same branch resolution and authorization as the other branch-scoped
            // actions.
            var status = await _inventoryService.GetTriggerStatusAsync(sucursalId);
            return Ok(status);
        }

        [HttpPost("api/trigger-toggle")]
        public async Task<IActionResult> ToggleTrigger([FromQuery] string action, [FromQuery] int sucursalId = 0)
        {
            if (sucursalId <= 0)
                sucursalId = GetSucursalIdFromClaim();
            else if (!await IsSucursalAutorizadaAsync(sucursalId))
                return Forbid();

            // The identity name, or "Admin" when it has none, is passed to the service along with
            // the raw action string, which this action does not validate.
            var usuario = User.Identity?.Name ?? "Admin";
            try
            {
                var result = await _inventoryService.ToggleInventoryLockAsync(action, sucursalId, usuario);
                // The service result's Enabled value is reported to the client as "locked", next
                // to the document id it returns.
                return Ok(new { success = true, locked = result.Enabled, documentId = result.DocumentId });
            }
            catch (ArgumentException ex)
            {
                // ArgumentException from the service maps to 400.
                return BadRequest(new { success = false, error = ex.Message });
            }
            catch (InvalidOperationException ex)
            {
                return BadRequest(new { 
                    success = false, 
                    error = ex.Message,
                    notInstalled = ex.Message.Contains("no está instalado")
                });
            }
            catch (Exception ex)
            {
                // Any other exception type falls through to 500.
                return StatusCode(500, new { success = false, error = ex.Message });
            }
        }

        [HttpPost("api/trigger-install")]
        public async Task<IActionResult> InstallTrigger()
        {
            var usuario = User.Identity?.Name ?? "Admin";
            try
            {
                await _inventoryService.InstalarTriggersAsync(usuario);
                // The confirmation text is sent in the "error" property even on success, so
                // clients read the message from the same field in both cases.
                return Ok(new { success = true, error = "Trigger instalado correctamente." });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { success = false, error = "No se pudo instalar el trigger: " + ex.Message });
            }
        }

        [HttpPost("api/inventario/inyectar")]
        public async Task<IActionResult> InyectarConteo([FromBody] InyectarConteoRequest req)
        {
            // A null body, a DocumentId of zero or less, or a null or empty Items list is rejected
            // with 400 before the service is called.
            if (req == null || req.DocumentId <= 0 || req.Items == null || !req.Items.Any())
                return BadRequest("Datos inválidos para inyección de conteo.");

            try
            {
                var ok = await _inventoryService.InyectarConteoAsync(req.DocumentId, req.Items);
                // A false result from the service gives 400, while an exception gives 500.
                if (!ok) return BadRequest("No se pudo inyectar el conteo.");
                return Ok(new { success = true });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { success = false, error = ex.Message });
            }
        }

        [HttpGet("api/inventario/actual")]
        public async Task<IActionResult> GetInventarioActual(int sucursalId = 0)
        {
            if (sucursalId <= 0)
                sucursalId = GetSucursalIdFromClaim();
            else if (!await IsSucursalAutorizadaAsync(sucursalId))
                return Forbid();
            try
            {
                // Same branch resolution as above; rows are returned as the repository produces
                // them.
                var rows = await _inventoryRepo.GetInventarioActualAsync(sucursalId);
                return Ok(rows);
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { success = false, error = ex.Message });
            }
        }

        [HttpPost("api/inventario/aplicar")]
        public async Task<IActionResult> AplicarInventario([FromQuery] int sucursalId = 0)
        {
            if (sucursalId <= 0)
                sucursalId = GetSucursalIdFromClaim();
            else if (!await IsSucursalAutorizadaAsync(sucursalId))
                return Forbid();
            try
            {
                var usuario = User.Identity?.Name ?? "Admin";
                // The service result object is returned unchanged as the response body.
                var result = await _inventoryService.AplicarInventarioAsync(sucursalId, usuario);
                return Ok(result);
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { success = false, error = ex.Message });
            }
        }

        // ── Historial de inventarios físicos (cierres) ───────────────────
        [HttpGet("api/inventario/historial")]
        public async Task<IActionResult> GetHistorialInventario()
        {
            try
            {
                // Not scoped by branch: the repository call takes no sucursalId.
                var rows = await _inventoryRepo.GetHistorialInventarioAsync();
                return Ok(rows);
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { error = ex.Message });
            }
        }

        [HttpGet("api/inventario/detalle/{documentId}")]
        public async Task<IActionResult> GetDetalleInventario(int documentId)
        {
            try
            {
                // documentId is not range-checked here, and no branch authorization is applied.
                var rows = await _inventoryRepo.GetDetalleDocumentoAsync(documentId);
                return Ok(rows);
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { error = ex.Message });
            }
        }

        /// <summary>Reads SucursalId from the user's claims. Falls back to 1.</summary>
        private int GetSucursalIdFromClaim()
        {
            // A claim of "3" yields 3, while a missing claim, "abc", "0" or "-2" all yield 1.
            return int.TryParse(User.FindFirst("SucursalId")?.Value, out var sid) && sid > 0 ? sid : 1;
        }

        /// <summary>
        /// Valida que el usuario actual esté autorizado para trabajar con la sucursal indicada.
        /// Los roles Admin/SuperAdmin/Administrador pueden ver cualquier sucursal.
        /// Resultado cacheado 30s para no martillar la BDD en cada llamada.
        /// </summary>
        private async Task<bool> IsSucursalAutorizadaAsync(int sucursalId)
        {
            // Callers send non-positive ids to the claim path, so this only guards direct use.
            if (sucursalId <= 0) return false;

            // The UserId check runs before the role check, so a user without a numeric UserId
            // claim is denied even with an admin role.
            var userIdClaim = User.FindFirst("UserId")?.Value;
            if (string.IsNullOrEmpty(userIdClaim) || !int.TryParse(userIdClaim, out var uid))
                return false;

            // The role is read by the standard role claim type URI and compared case-sensitively
            // against three exact names.
            var rol = User.FindFirst("http://schemas.microsoft.com/ws/2008/06/identity/claims/role")?.Value ?? "";
            if (rol == "Admin" || rol == "SuperAdmin" || rol == "Administrador")
                return true;

            // The key is per user, not per branch, so one query loads every branch the user may
            // access.
            var cacheKey = $"sucauth_{uid}";
            // A cache miss, or a cached null, triggers a fresh database query.
            if (!_cache.TryGetValue(cacheKey, out System.Collections.Generic.HashSet<int>? allowed) || allowed == null)
            {
                allowed = new System.Collections.Generic.HashSet<int>();
                try
                {
                    var connStr = _config.GetSecureConnectionString("ConexionIBC") ?? "";
                    using var db = new Microsoft.Data.SqlClient.SqlConnection(connStr);
                    await db.OpenAsync();
                    var rows = await db.QueryAsync<int>(
                        "SELECT SucursalId FROM POS_UsuariosSucursales WHERE IdUsuario = @uid",
                        new { uid });
                    foreach (var s in rows) allowed.Add(s);
                }
                catch { /* si falla la consulta, denegar */ }
                // Absolute 30-second expiry: changes to POS_UsuariosSucursales take up to 30
                // seconds to reach a cached user.
                _cache.Set(cacheKey, allowed, TimeSpan.FromSeconds(30));
            }
            // With allowed rows {2, 4}, branch 4 returns true and branch 3 returns false.
            return allowed.Contains(sucursalId);
        }
    }
}
