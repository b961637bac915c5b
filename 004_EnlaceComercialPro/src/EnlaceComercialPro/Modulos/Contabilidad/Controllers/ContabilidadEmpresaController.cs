/*
 * Exposes two endpoints on one route: a GET that reports the accounting companies offered by the
 * injected service plus the currently active one, and a POST that switches the active company.
 * Both read the same availability list from the service. The POST accepts an identifier only if it
 * matches an entry of that list, ignoring case, and then writes it to the session through the
 * filter's static helper, so later requests operate on the new choice.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services.Contabilidad;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers;

/// <summary>
/// Selección de la empresa con la que opera el módulo Contabilidad. El módulo
/// maneja una BD contable SEPARADA (no ligada a la vende/venpa activa): aquí se
/// guarda el Db elegido en la sesión.
/// </summary>
[Route("api/contabilidad/empresa-sel")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresPermission("Contabilidad.*")]
public class ContabilidadEmpresaController : ControllerBase
{
    private readonly IContabilidadEmpresaService _svc;
    public ContabilidadEmpresaController(IContabilidadEmpresaService svc) { _svc = svc; }

    /// <summary>Empresas disponibles + la actual (con marca de ligada).</summary>
    [HttpGet("")]
    public async Task<IActionResult> Estado()
    {
        var lista = await _svc.DisponiblesAsync();
        // A null result is tolerated, and actual is then sent as null.
        var act   = await _svc.ActualAsync();
        return Ok(new
        {
            ok       = true,
            actual   = act?.Db,
            empresas = lista.Select(e => new { db = e.Db, nombre = e.Nombre, ligada = e.Ligada })
        });
    }

    /// <summary>Selecciona la empresa contable (debe ser una disponible).</summary>
    [HttpPost("")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Seleccionar([FromForm] string db)
    {
        // Sólo identificador con forma de BD: validación barata antes de tocar
        // el servicio. La membresía en la lista de disponibles sigue siendo la
        // barrera real.
        if (!SynoBex.Modulos.Contabilidad.ContabilidadDbTenant.NombreOk(db))
            return BadRequest(new { ok = false, error = "Identificador de empresa contable inválido." });
        var lista = await _svc.DisponiblesAsync();
        var elegida = lista.FirstOrDefault(x =>
            string.Equals(x.Db, db, StringComparison.OrdinalIgnoreCase));
        // An identifier that passes the shape check but is not in the list is rejected here with
        // 400.
        if (elegida is null)
            return BadRequest(new { ok = false, error = "Empresa no disponible para el módulo Contabilidad." });

        // The list's own spelling is stored, not the form value: posting "emp01" when the list
        // holds "EMP01" saves "EMP01".
        ContabAcceso.Guardar(HttpContext, elegida.Db);
        return Ok(new { ok = true, db = elegida.Db });
    }
}
