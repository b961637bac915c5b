/*
 * Serves the page for the business's own companies, returns their list, and saves one company
 * through EmpresasPropiasServicio.GuardarAsync against the current company's connection string.
 * Only a save that yields status 200 with a body is posted to the bridge's SincronizarEmpresa
 * endpoint, and a successful bridge reply is relayed verbatim. Any thrown exception becomes a
 * logged, generic 500 through Error500.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Ventas.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
using System.Net.Http.Json;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers;

[Authorize]
[Route("api/EnlaceComercialPro")]
public class EmpresasPropiasController : Controller
{
    private readonly BridgeHttpClientFactory _bridgeFactory;
    private readonly ICompanyContext         _companyContext;
    private readonly ILogger<EmpresasPropiasController> _logger;

    public EmpresasPropiasController(
        BridgeHttpClientFactory bridgeFactory,
        ICompanyContext companyContext,
        ILogger<EmpresasPropiasController> logger)
    {
        _bridgeFactory  = bridgeFactory;
        _companyContext = companyContext;
        _logger         = logger;
    }

    /// <summary>
    /// Read from the company context on every access rather than cached, so each call uses
    /// whichever company the context resolves at that moment.
    /// </summary>
    private string _connectionString => _companyContext.ConnectionString;

    private const string MsgError = "Ocurrió un error al procesar la solicitud.";

    /// <summary>
    /// Logs the full exception but returns only the fixed message, so exception details never reach
    /// the client.
    /// </summary>
    private IActionResult Error500(Exception ex)
    {
        _logger.LogError(ex, MsgError);
        return StatusCode(500, new { success = false, message = MsgError });
    }

    // ============================================================
    //  MÓDULO: EMPRESAS SDK
    // ============================================================

    [Authorize(Policy = "Interno"), ModuloActivo("MOD_EMPRESAS_SDK", "MOD_CLIENTES"), RequiresPermission("EmpresasSDK", "Clientes")]
    [HttpGet("empresas-sdk")]
    public IActionResult EmpresasSDK()
    {
        ViewData["Accion"]     = "Empresas SDK";
        ViewData["Controller"] = "Ventas";
        return View("~/Views/EnlaceComercialPro/EmpresasSDK.cshtml");
    }

    /// <summary>
    /// The class-level Authorize and this Interno policy both apply, so the caller must be
    /// authenticated and also meet the policy.
    /// </summary>
    [Authorize(Policy = "Interno"), ModuloActivo("MOD_EMPRESAS_SDK", "MOD_CLIENTES"), RequiresPermission("EmpresasSDK", "Clientes")]
    [HttpGet("empresas-sdk/lista")]
    public async Task<IActionResult> GetEmpresasSDK()
    {
        try
        {
            var empresas = await EmpresasPropiasServicio.ListarAsync(_connectionString);
            return Ok(empresas);
        }
        catch (Exception ex) { return Error500(ex); }
    }

    [Authorize(Policy = "Interno"), ModuloActivo("MOD_EMPRESAS_SDK", "MOD_CLIENTES"), RequiresPermission("EmpresasSDK", "Clientes")]
    [HttpPost("empresas-sdk/guardar"), ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarEmpresaSDK([FromBody] JsonElement data)
    {
        try
        {
            var resultado = await EmpresasPropiasServicio.GuardarAsync(_connectionString, data);
            // A failed save keeps the service's own status and sends its message under both
            // mensaje and message keys. A 200 result with no body also stops here, so the bridge
            // is only called when there is data to send.
            if (resultado.Estado != StatusCodes.Status200OK || resultado.Cuerpo is null)
                return StatusCode(resultado.Estado, new { success = false, mensaje = resultado.Mensaje, message = resultado.Mensaje });

            // A new bridge client is created for each call, and the body is the node returned by
            // the save, serialized as UTF-8 JSON.
            var response = await _bridgeFactory.Create()
                .PostAsync("SincronizarEmpresa", new StringContent(resultado.Cuerpo.ToJsonString(), System.Text.Encoding.UTF8, "application/json"));
            var remoteBody = await response.Content.ReadAsStringAsync();
            if (response.IsSuccessStatusCode)
                return Content(remoteBody, "application/json");

            // Only the first 500 characters of the bridge reply are logged, so a 1,200-character
            // error body logs characters 0 to 499. The client then gets a generic 400 whatever
            // status the bridge returned.
            _logger.LogError("[GuardarEmpresaSDK] Bridge REST respondió {Status}: {Body}",
                (int)response.StatusCode,
                remoteBody.Length > 500 ? remoteBody[..500] : remoteBody);

            return BadRequest(new { success = false, message = "Error al guardar la empresa" });
        }
        catch (Exception ex) { return Error500(ex); }
    }
}
