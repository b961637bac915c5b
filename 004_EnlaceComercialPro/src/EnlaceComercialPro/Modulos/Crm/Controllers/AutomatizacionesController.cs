/*
 * Serves the automation-rules page and its JSON endpoints, with every action passing straight
 * through to the injected engine service. Only Guardar checks its input, answering 400 with an
 * ok=false error before the engine is called. Successful replies are wrapped as {ok = true, ...}.
 * Both POST actions require an antiforgery token, so the page must send one with each save or
 * delete.
 */
#nullable enable
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

[Authorize(Policy = "Crm.SistemaAdmin")]
[Route("Crm/Automatizaciones")]
[Filters.ModuloActivo("MOD_CRM")]
public class AutomatizacionesController : Controller
{
    private readonly IAutomationEngineService _engine;

    public AutomatizacionesController(IAutomationEngineService engine)
    {
        _engine = engine;
    }

    // ── Vista ──

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["ModuloActivo"] = "Crm";
        ViewBag.Titulo = "Automatizaciones";
        return View("Automatizaciones");
    }

    // ── API: Listar ──

    [HttpGet("api/listar")]
    public async Task<IActionResult> Listar()
    {
        var datos = await _engine.ListarAsync();
        return Json(new { ok = true, rows = datos });
    }

    // ── API: Guardar ──

    private static readonly string[] TriggersValidos =
    [
        "crm.cliente.creado",
        "crm.cliente.actualizado",
        "crm.cliente.cambio_estado",
        "crm.actividad.creada",
        "crm.venta.creada",
        "crm.venta.cambio_estado",
        "crm.documento.creado",
        "crm.cobro.creado"
    ];

    /// <summary>
    /// Empty or whitespace text counts as valid, so conditions and actions may be left out. Any
    /// other text must parse as one complete JSON document, and the parsed document is disposed at
    /// once because only success matters.
    /// </summary>
    private static bool JsonValido(string s)
    {
        if (string.IsNullOrWhiteSpace(s)) return true;
        try { using var doc = System.Text.Json.JsonDocument.Parse(s); return true; } catch { return false; }
    }

    [HttpPost("api/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] AutomatizacionDto req)
    {
        // This check runs first, so the length check below never sees a null Nombre.
        if (string.IsNullOrWhiteSpace(req.Nombre) || string.IsNullOrWhiteSpace(req.Trigger_Tipo))
            return BadRequest(new { ok = false, error = "Nombre y tipo de trigger son requeridos" });

        // The match against TriggersValidos is exact and case-sensitive, so "CRM.venta.creada" is
        // rejected.
        if (Array.IndexOf(TriggersValidos, req.Trigger_Tipo) < 0)
            return BadRequest(new { ok = false, error = "Tipo de trigger no reconocido" });

        if (req.Nombre.Length > 150)
            return BadRequest(new { ok = false, error = "El nombre no puede exceder 150 caracteres" });

        // Descripcion may be null or empty, and only text over 500 characters is rejected.
        if (!string.IsNullOrEmpty(req.Descripcion) && req.Descripcion.Length > 500)
            return BadRequest(new { ok = false, error = "La descripción no puede exceder 500 caracteres" });

        if (!JsonValido(req.Condiciones))
            return BadRequest(new { ok = false, error = "El campo Condiciones no es JSON válido" });

        if (!JsonValido(req.Acciones))
            return BadRequest(new { ok = false, error = "El campo Acciones no es JSON válido" });

        // This line is reached only after every check passes, and the engine's returned id is sent
        // back as idAutomatizacion.
        var id = await _engine.GuardarAsync(req);
        return Json(new { ok = true, idAutomatizacion = id });
    }

    // ── API: Eliminar ──

    [HttpPost("api/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id)
    {
        await _engine.EliminarAsync(id);
        return Json(new { ok = true });
    }

    // ── API: Log ──

    [HttpGet("api/{id:int}/log")]
    public async Task<IActionResult> Log(int id, [FromQuery] int limit = 100)
    {
        // When the query string has no limit, it is 100, and the value is passed to the engine
        // unchanged.
        var datos = await _engine.LogAsync(id, limit);
        return Json(new { ok = true, rows = datos });
    }
}
