/*
 * Validates a posted company database choice for the HR screens and stores it for later requests.
 * The catalog is checked first and, on a miss, reloaded once with ListAsync(true) and checked
 * again. The user's HR-module access to that company is then checked. Either failure returns 400
 * with ok=false.
 */
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

// Selector de Fuente de Información del módulo de Recursos Humanos.
//
// POST (NUNCA GET): cambia la selección de empresa que el resto de la vista RRHH ya sabe leer.
// Se valida contra el catálogo de empresas y contra el acceso efectivo del usuario a esa empresa.
[Route("api/rrhh/nomina-empresa")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresPermission(new[] { "Nomina", "Empleados.Asistencia", "Empleados.AsistenciaConfig", "Empleados.Alta", "Empleados.Expedientes", "Empleados.Prestaciones", "Empleados.Centros", "Empleados.AppTrabajador", "ValidadorSua.*" })]
public class RrhhNominaEmpresaController : ControllerBase
{
    // Serves both the catalog membership check and the per-user access check.
    private readonly INominaEmpresaCatalog _catalog;

    public RrhhNominaEmpresaController(INominaEmpresaCatalog catalog) => _catalog = catalog;

    // Posts go to the base route and must carry an antiforgery token.
    [HttpPost("")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Seleccionar([FromForm] string db)
    {
        // Catálogo posiblemente desactualizado: se recarga antes de volver a validar.
        if (!_catalog.IsValid(db))
            await _catalog.ListAsync(true);

        // Defensa de identidad: ninguna empresa opaca a cualquier caller (user/empresa/permiso).
        if (!_catalog.IsValid(db) || !await _catalog.UserCanAccessAsync(User, db, EnterpriseValidationService.AccessModuleRrhh))
            return BadRequest(new { ok = false, error = "Datasource de empresa inválido." });

        // Runs only after both checks pass, so a rejected db is never stored.
        RrhhEmpresaScope.Apply(HttpContext, db);
        return Ok(new { ok = true, db });
    }
}
