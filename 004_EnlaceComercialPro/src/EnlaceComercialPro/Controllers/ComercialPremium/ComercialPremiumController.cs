/*
 * Serves the premium Mini-ERP page, lists premium customers through the premium service, and
 * relays ping, catalogue and invoice calls to the default ERP bridge. Every action first passes
 * the internal policy, the module check and the ComercialPremium permission declared on the class.
 * All relayed calls go through Proxy, which returns the bridge's JSON text unchanged and turns
 * send failures into a 502.
 */
using System.Net.Http.Json;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services.ComercialPremium;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Controllers.ComercialPremium;

[Authorize(Policy = "Interno")]
[RequiresModule("MOD_COMERCIAL_PREMIUM", "MOD_SDK_ERP", "MOD_COMERCIAL")]
[RequiresPermission("ComercialPremium")]
public class ComercialPremiumController : Controller
{
    private readonly IComercialPremiumService _svc;
    private readonly BridgeHttpClientFactory _bridgeFactory;
    private readonly ILogger<ComercialPremiumController> _logger;

    public ComercialPremiumController(IComercialPremiumService svc, BridgeHttpClientFactory bridgeFactory, ILogger<ComercialPremiumController> logger)
    {
        _svc = svc;
        _bridgeFactory = bridgeFactory;
        _logger = logger;
    }

    [HttpGet("/comercial-premium")]
    public IActionResult Index()
    {
        // The role claim is found here by a case-insensitive claim type. The Super Administrador
        // and TI roles are refused the page with Forbid even after passing the class-level checks.
        var roleRaw = User.Claims.FirstOrDefault(c => string.Equals(c.Type, EnlaceComercialPro.Services.ClaimTypes.Role, StringComparison.OrdinalIgnoreCase))?.Value ?? "";
        if (string.Equals(roleRaw, "Super Administrador", StringComparison.OrdinalIgnoreCase) || string.Equals(roleRaw, "TI", StringComparison.OrdinalIgnoreCase))
        {
            return Forbid();
        }

        // Both flags are passed as strings to the shared Mini-ERP view under ModComercial.
        ViewData["IsImpersonating"] = "true";
        ViewData["ImpersonationBadge"] = "Mini-ERP";
        return View("~/Views/ModComercial/MiniERP/Index.cshtml");
    }

    [HttpGet("api/comercial-premium/clientes-lista")]
    public async Task<IActionResult> ClientesLista([FromQuery] string? q = null)
    {
        try
        {
            var clientes = await _svc.ListarClientesAsync(q);
            return Ok(new { ok = true, clientes = clientes });
        }
        catch (SqlException ex) when (ex.Number == 208)
        {
            // SQL Server error 208 means an object name could not be resolved. A missing view or
            // table is therefore reported as a 200 with noInstalado and an empty list, not as a
            // server error.
            _logger.LogWarning("ClientesLista: tabla EnlaceSuite no disponible");
            return Ok(new { ok = false, noInstalado = true, clientes = Array.Empty<object>(), error = "La vista de clientes aún no está disponible en esta instalación." });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al listar clientes premium");
            return StatusCode(500, new { ok = false, error = "Error interno al obtener clientes." });
        }
    }

    /// <summary>
    /// Each call builds a bridge client with a 30-second timeout and disposes it when the try block
    /// ends. GET sends no body. POST sends the raw JSON text of the bound element, or no content
    /// when body is null.
    /// </summary>
    private async Task<IActionResult> Proxy(HttpMethod m, string bridgePath, System.Text.Json.JsonElement? body)
    {
        HttpResponseMessage resp;
        try
        {
            using var client = _bridgeFactory.CreateForDefaultBridge(TimeSpan.FromSeconds(30));
            if (m == HttpMethod.Get)
                resp = await client.GetAsync(bridgePath);
            else
            {
                var content = body.HasValue
                    ? new StringContent(body.Value.GetRawText(), System.Text.Encoding.UTF8, "application/json")
                    : null;
                resp = await client.PostAsync(bridgePath, content);
            }
        }
        catch (Exception ex)
        {
            // Only failures while sending are caught here and become a 502, because an HTTP error
            // status from the bridge does not throw.
            _logger.LogError(ex, "Premium proxy error {Path}", bridgePath);
            return StatusCode(502, new { ok = false, error = "Error de comunicación con el servicio ERP (bridge)." });
        }

        var text = await resp.Content.ReadAsStringAsync();
        if (!resp.IsSuccessStatusCode)
        {
            // Bridge errors keep the bridge's status code and body. An empty body is replaced by a
            // minimal JSON object so callers still get valid JSON; for example, a blank 404
            // becomes a 404 with success false.
            return new ContentResult { StatusCode = (int)resp.StatusCode, Content = string.IsNullOrWhiteSpace(text) ? "{\"success\":false}" : text, ContentType = "application/json" };
        }

        return Content(text, "application/json");
    }

    [HttpGet("api/comercial-premium/ping")]
    public Task<IActionResult> Ping() => Proxy(HttpMethod.Get, "api/ping", null);

    [HttpGet("api/comercial-premium/conceptos")]
    public Task<IActionResult> Conceptos() => Proxy(HttpMethod.Get, "api/catalogos/conceptos", null);

    /// <summary>
    /// The POST actions bind any JSON body as an element and forward it unchanged, so only the
    /// bridge checks its shape.
    /// </summary>
    [HttpPost("api/comercial-premium/clientes")]
    public Task<IActionResult> Clientes([FromBody] System.Text.Json.JsonElement b) => Proxy(HttpMethod.Post, "api/catalogos/clientes", b);

    [HttpPost("api/comercial-premium/productos")]
    public Task<IActionResult> Productos([FromBody] System.Text.Json.JsonElement b) => Proxy(HttpMethod.Post, "api/catalogos/productos", b);

    [HttpPost("api/comercial-premium/unidades")]
    public Task<IActionResult> Unidades([FromBody] System.Text.Json.JsonElement b) => Proxy(HttpMethod.Post, "api/catalogos/unidades", b);

    [HttpPost("api/comercial-premium/facturas")]
    public Task<IActionResult> Facturas([FromBody] System.Text.Json.JsonElement b) => Proxy(HttpMethod.Post, "api/facturas", b);
}
