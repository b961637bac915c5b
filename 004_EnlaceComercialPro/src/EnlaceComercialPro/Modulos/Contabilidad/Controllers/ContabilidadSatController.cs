/*
 * Forwards requests for the SAT download agent through the bridge HTTP client and hands the
 * agent's reply back to the caller. Each action builds an agent path, resolves it to a full URL
 * with SatUrlAsync, opens a client from BridgeContab and returns the agent's body unchanged as
 * JSON. Actions that take an RFC first pass it through AcotarRfcSatAsync, answer 403 when that
 * yields null, and use only the returned value afterwards. A missing agent or any exception ends
 * in HTTP 200 with success=false, so callers must read that flag rather than the status code.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using System.Text;
using System.Text.Json;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers;

/// <summary>
/// Endpoints del agente de descarga SAT: reenvían las peticiones al agente a través del bridge.
/// </summary>
[Authorize]
[Route("api/EnlaceComercialPro")]
public class ContabilidadSatController : ContabilidadAgenteBase
{
    /// <summary>
    /// Keeps no state of its own; every dependency goes to ContabilidadAgenteBase, which supplies
    /// SatUrlAsync, BridgeContab, AcotarRfcSatAsync and _logger.
    /// </summary>
    public ContabilidadSatController(IConfiguration configuration, BridgeHttpClientFactory bridgeFactory,
        ILogger<ContabilidadSatController> logger, ICompanyContext companyContext)
        : base(configuration, bridgeFactory, logger, companyContext) { }

    // ── GET /sat/config ─────────────────────────────────────────────
    [Authorize(Policy = "Interno")]
    [RequiresPermission("Contabilidad.DescargaSat")]
    [ModuloActivo("MOD_DESCARGA_SAT")]
    [HttpGet("sat/config")]
    public async Task<IActionResult> SatConfigGet()
    {
        // The agent URL is resolved before any client is created, so a missing agent returns early
        // without opening a connection.
        var (agenteOk, url) = await SatUrlAsync("/api/config");
        if (!agenteOk) return Ok(new { success = false, error = "Agente no encontrado" });

        try
        {
            // A new client is created and disposed within each request.
            using var client = BridgeContab();
            var resp = await client.GetAsync(url);
            var content = await resp.Content.ReadAsStringAsync();
            // The agent's body goes back verbatim and Content answers 200, so an error status from
            // the agent is not passed on to the caller.
            return Content(content, "application/json");
        }
        catch (Exception ex) { _logger.LogWarning(ex, "SatConfigGet error"); return Ok(new { success = false, error = "Error de conexión" }); }
    }

    // ── POST /sat/config ────────────────────────────────────────────
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [ModuloActivo("MOD_DESCARGA_SAT")]
    [ValidateAntiForgeryToken]
    [HttpPost("sat/config")]
    public async Task<IActionResult> SatConfigSet([FromBody] JsonElement body)
    {
        var (agenteOk, url) = await SatUrlAsync("/api/config");
        if (!agenteOk) return Ok(new { success = false, error = "Agente no encontrado" });

        try
        {
            using var client = BridgeContab();
            // GetRawText re-emits the received JSON text, so the agent gets the configuration
            // exactly as the caller sent it.
            var resp = await client.PostAsync(url, new StringContent(body.GetRawText(), Encoding.UTF8, "application/json"));
            var content = await resp.Content.ReadAsStringAsync();
            return Content(content, "application/json");
        }
        catch (Exception ex) { _logger.LogWarning(ex, "SatConfigSet error"); return Ok(new { success = false, error = "Error de conexión" }); }
    }

    // ── DELETE /sat/config?rfc= ─────────────────────────────────────
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [ModuloActivo("MOD_DESCARGA_SAT")]
    [ValidateAntiForgeryToken]
    [HttpDelete("sat/config")]
    public async Task<IActionResult> SatConfigDel(string rfc)
    {
        // The RFC checked and returned here, not the raw query value, is what goes into the agent
        // path; a null result stops the request with 403 before the agent is contacted.
        var rfcAcotado = await AcotarRfcSatAsync(rfc);
        if (rfcAcotado == null) return StatusCode(403, new { success = false, error = "RFC requerido" });
        // The RFC is escaped as a path segment, so for example "A/B" becomes "A%2FB" and cannot
        // add segments to the route.
        var (agenteOk, url) = await SatUrlAsync($"/api/config/{Uri.EscapeDataString(rfcAcotado)}");
        if (!agenteOk) return Ok(new { success = false, error = "Agente no encontrado" });

        try
        {
            using var client = BridgeContab();
            var resp = await client.DeleteAsync(url);
            var content = await resp.Content.ReadAsStringAsync();
            return Content(content, "application/json");
        }
        catch (Exception ex) { _logger.LogWarning(ex, "SatConfigDel error"); return Ok(new { success = false, error = "Error de conexión" }); }
    }

    // ── POST /sat/descargar ─────────────────────────────────────────
    [Authorize(Policy = "Interno")]
    [RequiresPermission("Contabilidad.DescargaSat")]
    [ValidateAntiForgeryToken]
    [ModuloActivo("MOD_DESCARGA_SAT")]
    [HttpPost("sat/descargar")]
    public async Task<IActionResult> SatDescargar(string rfc, string desde, string hasta, string emitidos = "0", string metadata = "0")
    {
        var rfcAcotado = await AcotarRfcSatAsync(rfc);
        if (rfcAcotado == null) return StatusCode(403, new { success = false, error = "RFC requerido" });

        try
        {
            using var client = BridgeContab();
            // Raises HttpClient's default 100-second timeout to ten minutes for the download; it
            // must be set before the client sends its first request, which happens further down.
            client.Timeout = TimeSpan.FromMinutes(10);
            // Every value is escaped as query data: a null desde or hasta becomes an empty string,
            // a null emitidos or metadata becomes "0", and a value such as "a b" is sent as
            // "a%20b".
            var path = $"/api/descargar?rfc={Uri.EscapeDataString(rfcAcotado ?? "")}&desde={Uri.EscapeDataString(desde ?? "")}&hasta={Uri.EscapeDataString(hasta ?? "")}&emitidos={Uri.EscapeDataString(emitidos ?? "0")}&metadata={Uri.EscapeDataString(metadata ?? "0")}";
            // Here the client already exists when the agent lookup runs, so a missing agent
            // disposes an unused client.
            var (agenteOk, url) = await SatUrlAsync(path);
            if (!agenteOk) return Ok(new { success = false, error = "Agente no encontrado" });

            // The request body is empty because all parameters travel in the query string.
            var resp = await client.PostAsync(url, new StringContent(""));
            var content = await resp.Content.ReadAsStringAsync();
            return Content(content, "application/json");
        }
        catch (Exception ex) { _logger.LogWarning(ex, "SatDescargar error"); return Ok(new { success = false, error = "Error de conexión" }); }
    }

    // ── GET /sat/descargados?rfc=&id= ───────────────────────────────
    [Authorize(Policy = "Interno")]
    [RequiresPermission("Contabilidad.DescargaSat")]
    [ModuloActivo("MOD_DESCARGA_SAT")]
    [HttpGet("sat/descargados")]
    public async Task<IActionResult> SatDescargados(string rfc = "", string id = "")
    {
        // With an id the RFC check is skipped and the lookup uses the id alone; without one, an
        // RFC must pass AcotarRfcSatAsync and replaces the incoming rfc.
        if (string.IsNullOrWhiteSpace(id))
        {
            var rfcAcotado = await AcotarRfcSatAsync(rfc);
            if (rfcAcotado == null) return StatusCode(403, new { success = false, error = "RFC requerido" });
            rfc = rfcAcotado;
        }

        try
        {
            using var client = BridgeContab();
            // A non-blank id selects a single entry by path segment; otherwise the list is
            // filtered by the checked RFC.
            var path = string.IsNullOrWhiteSpace(id)
                ? $"/api/descargados?rfc={Uri.EscapeDataString(rfc)}"
                : $"/api/descargados/{Uri.EscapeDataString(id)}";
            var (agenteOk, url) = await SatUrlAsync(path);
            if (!agenteOk) return Ok(new { success = false, error = "Agente no encontrado" });

            var resp = await client.GetAsync(url);
            var content = await resp.Content.ReadAsStringAsync();
            return Content(content, "application/json");
        }
        catch (Exception ex) { _logger.LogWarning(ex, "SatDescargados error"); return Ok(new { success = false, error = "Error de conexión" }); }
    }

    // ── POST /sat/cargar-pendientes ─────────────────────────────────
    [Authorize(Policy = "Interno")]
    [RequiresPermission("Contabilidad.DescargaSat")]
    [ValidateAntiForgeryToken]
    [ModuloActivo("MOD_DESCARGA_SAT")]
    [HttpPost("sat/cargar-pendientes")]
    public async Task<IActionResult> SatCargarPendientes(string rfc = "")
    {
        var rfcAcotado = await AcotarRfcSatAsync(rfc);
        if (rfcAcotado == null) return StatusCode(403, new { success = false, error = "RFC requerido" });

        try
        {
            // In this action the URL is resolved before the client is created, so no client is
            // opened when the agent is missing.
            var (agenteOk, url) = await SatUrlAsync($"/api/cargar-pendientes?rfc={Uri.EscapeDataString(rfcAcotado)}");
            if (!agenteOk) return Ok(new { success = false, error = "Agente no encontrado" });
            using var client = BridgeContab();

            // Only the checked RFC is sent, in the query string, with an empty body.
            var resp = await client.PostAsync(url, new StringContent(""));
            var content = await resp.Content.ReadAsStringAsync();
            return Content(content, "application/json");
        }
        catch (Exception ex) { _logger.LogWarning(ex, "SatCargarPendientes error"); return Ok(new { success = false, error = "Error de conexión" }); }
    }

    // ── POST /sat/sincronizar-cancelaciones?rfc&desde&hasta&emitidos ─
    [Authorize(Policy = "Interno")]
    [RequiresPermission("Contabilidad.DescargaSat")]
    [ValidateAntiForgeryToken]
    [ModuloActivo("MOD_DESCARGA_SAT")]
    [HttpPost("sat/sincronizar-cancelaciones")]
    public async Task<IActionResult> SatSincronizarCancelaciones(
        string rfc = "", string desde = "", string hasta = "", string emitidos = "")
    {
        var rfcAcotado = await AcotarRfcSatAsync(rfc);
        if (rfcAcotado == null) return StatusCode(403, new { success = false, error = "RFC requerido" });

        try
        {
            using var client = BridgeContab();
            // Unlike SatDescargar, a missing emitidos is forwarded as an empty string rather than
            // "0", leaving its default to the agent.
            var path = $"/api/sincronizar-cancelaciones?rfc={Uri.EscapeDataString(rfcAcotado)}" +
                       $"&desde={Uri.EscapeDataString(desde ?? "")}&hasta={Uri.EscapeDataString(hasta ?? "")}" +
                       $"&emitidos={Uri.EscapeDataString(emitidos ?? "")}";
            var (agenteOk, url) = await SatUrlAsync(path);
            if (!agenteOk) return Ok(new { success = false, error = "Agente no encontrado" });

            // The date range and emitidos flag go through unvalidated; only the RFC is checked
            // before forwarding.
            var resp = await client.PostAsync(url, new StringContent(""));
            var content = await resp.Content.ReadAsStringAsync();
            return Content(content, "application/json");
        }
        catch (Exception ex)
        {
            // Exceptions are logged as warnings and reported as a generic connection error with
            // HTTP 200, the same shape as every other action in this controller.
            _logger.LogWarning(ex, "SatSincronizarCancelaciones error");
            return Ok(new { success = false, error = "Error de conexión" });
        }
    }
}
