/*
 * Serves JSON endpoints behind a single admin page for managing outgoing webhook subscriptions.
 * Every service call passes the current company id from Emp(), scoping it to that company. Save,
 * delete and test also check write permission inside the action and require an antiforgery token,
 * on top of the class-level read policy and module filters. The event catalog is a fixed static
 * array served as it stands.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Crm.Servicios.Webhooks;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

/// <summary>
/// Admin de webhooks salientes. Ruta /Crm/Webhooks. Requiere CrmConfiguracion.Webhooks;
/// el control de guardar/eliminar/probar usa RequirePermissionForWrite.
/// </summary>
[Route("Crm/Webhooks")]
[Authorize(Policy = "Crm.ConfiguracionRead")]
[ModuloActivo("MOD_CRM")]
[RequiresPermission("CrmConfiguracion.Webhooks")]
public class WebhooksController : Controller
{
    private readonly IWebhooksService _svc;
    public WebhooksController(IWebhooksService svc) => _svc = svc;

    /// <summary>
    /// Falls back to "sistema" when the request has no authenticated name, and this value is passed
    /// as the saving user to GuardarAsync.
    /// </summary>
    private string Usuario() => User.Identity?.Name ?? "sistema";
    private string Emp() => HttpContext.GetEmpresaId();

    /// <summary>Catálogo de eventos soportados.</summary>
    private static readonly string[] EventosDisponibles =
    {
        "contacto.creado", "contacto.actualizado",
        "dealId.creado", "dealId.ganado", "dealId.perdido",
        "dealId.actividad", "conversacion.mensaje_nuevo"
    };

    [HttpGet("")]
    public IActionResult Index() => View();

    [HttpGet("api/eventos")]
    public IActionResult Eventos() => Json(new { ok = true, eventos = EventosDisponibles });

    [HttpGet("api/list")]
    public async Task<IActionResult> Listar()
        => Json(new { ok = true, rows = await _svc.ListarAsync(Emp()) });

    [HttpGet("api/{id:int}")]
    public async Task<IActionResult> Get(int id)
    {
        var d = await _svc.GetAsync(id, Emp());
        return d == null ? NotFound(new { ok = false, error = "No encontrado" }) : Json(new { ok = true, webhook = d });
    }

    [HttpPost("api/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] WebhookDto req)
    {
        if (!User.RequirePermissionForWrite("CrmConfiguracion.Webhooks")) return Forbid();
        if (req == null || string.IsNullOrWhiteSpace(req.Nombre) || string.IsNullOrWhiteSpace(req.Url))
            return BadRequest(new { ok = false, error = "Nombre y URL son obligatorios." });
        if (!Uri.TryCreate(req.Url, UriKind.Absolute, out var uri)
            || !string.Equals(uri.Scheme, "https", StringComparison.OrdinalIgnoreCase)
            || (!uri.IsDefaultPort && uri.Port != 443))
            return BadRequest(new { ok = false, error = "La URL debe ser https:// en el puerto estándar 443 (sin puerto explícito)." });
        var id = await _svc.GuardarAsync(req, Usuario(), Emp(), HttpContext.GetAppId());
        // Any id of zero or less returned by the service is reported as not found.
        return id > 0 ? Json(new { ok = true, idWebhook = id }) : NotFound(new { ok = false, error = "No encontrado" });
    }

    [HttpPost("api/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id)
    {
        if (!User.RequirePermissionForWrite("CrmConfiguracion.Webhooks")) return Forbid();
        return (await _svc.EliminarAsync(id, Emp())) ? Json(new { ok = true }) : NotFound(new { ok = false, error = "No encontrado" });
    }

    /// <summary>Envía un evento de prueba a la URL del webhook.</summary>
    [HttpPost("api/{id:int}/probar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Probar(int id)
    {
        if (!User.RequirePermissionForWrite("CrmConfiguracion.Webhooks")) return Forbid();
        // The response's ok stays true whenever the test ran, while the delivery result goes in
        // entregado and the service's status and summary go in status and error.
        var (ok, status, resumen) = await _svc.ProbarAsync(id, Emp());
        return Json(new { ok = true, entregado = ok, status, error = resumen });
    }
}
