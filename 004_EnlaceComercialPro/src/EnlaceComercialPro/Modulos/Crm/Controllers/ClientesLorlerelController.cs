/*
 * Forwards the import modal's search and link requests to the client-table service and turns every
 * outcome into a JSON body with an ok flag. Success returns 200 with rows or the new id. Argument
 * errors and functional warnings return 400 with the exception message. Anything else returns 500
 * with a fixed message, so internal details never reach the browser. The two POST actions also
 * require an antiforgery token.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.ClientesLorlerel;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

/// <summary>
/// Endpoints AJAX del modal de importación desde la tabla de clientes COMPAC (BriteVex Comercial).
/// Expone búsquedas y vínculos tanto hacia prospectos como hacia empresas.
/// </summary>
[Authorize(Policy = "Crm.ClientesLorlerel")]
[Route("Crm/ClientesLorlerel")]
[Filters.ModuloActivo(new[] { "MOD_CRM" })]
public class ClientesLorlerelController : Controller
{
    private readonly IClientesLorlerelService _lorlerel;

    public ClientesLorlerelController(IClientesLorlerelService lorlerel) { _lorlerel = lorlerel; }

    // The fallback keeps the user passed to the service non-null when the identity has no name.
    private string Usuario() => User.Identity?.Name ?? "sistema";

    /// <summary>GET /Crm/ClientesLorlerel/buscar-prospecto?q=&amp;limite=25.</summary>
    [HttpGet("buscar-prospecto")]
    public async Task<IActionResult> BuscarProspecto([FromQuery] string? q, [FromQuery] int limite = 25)
    {
        try
        {
            // q and limite go through unchanged: the controller neither trims the text nor bounds
            // the limit, and 25 applies only when the query string omits it.
            var items = await _lorlerel.BuscarAsync(q, limite);
            return Json(new { ok = true, rows = items });
        }
        catch (ClientesLorlerelAvisoException ex)
        {
            // Aviso funcional: el cuerpo trae el mensaje para que el modal lo muestre en su
            // alerta sin colapsar a un error genérico.
            return BadRequest(new { ok = false, error = ex.Message });
        }
        catch (Exception)
        {
            // The caught exception is discarded here, and only this fixed text reaches the caller.
            return StatusCode(500, new { ok = false, error = "No se pudo consultar la tabla de clientes COMPAC." });
        }
    }

    /// <summary>POST /Crm/ClientesLorlerel/vincular-prospecto/{be} — importa el cliente COMPAC como prospecto.</summary>
    [HttpPost("vincular-prospecto/{be:int}")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> VincularProspecto(int be)
    {
        try
        {
            // The int route constraint means a non-numeric segment never matches this action, so
            // be is always an integer here.
            var id = await _lorlerel.VincularComoProspectoAsync(be, Usuario());
            return Json(new { ok = true, idProspecto = id });
        }
        catch (ArgumentException ex)
        {
            // Invalid input reported by the service becomes a 400 carrying its own message, and
            // this clause must stay ahead of the general catch.
            return BadRequest(new { ok = false, error = ex.Message });
        }
        catch (ClientesLorlerelAvisoException ex)
        {
            // El modal espera el cuerpo { error } y lo muestra tal cual en su zona de alerta;
            // no se colapsa a un 500 genérico.
            return BadRequest(new { ok = false, error = ex.Message });
        }
        catch (Exception)
        {
            return StatusCode(500, new { ok = false, error = "No se pudo crear el prospecto desde el cliente COMPAC." });
        }
    }

    /// <summary>GET /Crm/ClientesLorlerel/buscar-empresa?q=&amp;limite=25.</summary>
    [HttpGet("buscar-empresa")]
    public async Task<IActionResult> BuscarEmpresa([FromQuery] string? q, [FromQuery] int limite = 25)
    {
        try
        {
            // Same contract as BuscarProspecto, but uses the service's company-oriented search.
            var items = await _lorlerel.BuscarParaEmpresaAsync(q, limite);
            return Json(new { ok = true, rows = items });
        }
        catch (ClientesLorlerelAvisoException ex)
        {
            // Aviso funcional: el cuerpo trae el mensaje para que el modal lo muestre en su
            // alerta sin colapsar a un error genérico.
            return BadRequest(new { ok = false, error = ex.Message });
        }
        catch (Exception)
        {
            return StatusCode(500, new { ok = false, error = "No se pudo consultar la tabla de clientes COMPAC." });
        }
    }

    /// <summary>POST /Crm/ClientesLorlerel/vincular-empresa/{be} — importa el cliente COMPAC como empresa.</summary>
    [HttpPost("vincular-empresa/{be:int}")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> VincularEmpresa(int be)
    {
        try
        {
            // Mirrors VincularProspecto but returns the new company id under idEmpresa instead of
            // idProspecto.
            var id = await _lorlerel.VincularComoEmpresaAsync(be, Usuario());
            return Json(new { ok = true, idEmpresa = id });
        }
        catch (ArgumentException ex)
        {
            return BadRequest(new { ok = false, error = ex.Message });
        }
        catch (ClientesLorlerelAvisoException ex)
        {
            // El modal espera el cuerpo { error } y lo muestra tal cual en su zona de alerta;
            // no se colapsa a un 500 genérico.
            return BadRequest(new { ok = false, error = ex.Message });
        }
        catch (Exception)
        {
            // As with the prospect link, the exception detail is dropped and a fixed message is
            // returned.
            return StatusCode(500, new { ok = false, error = "No se pudo crear la empresa desde el cliente COMPAC." });
        }
    }
}
