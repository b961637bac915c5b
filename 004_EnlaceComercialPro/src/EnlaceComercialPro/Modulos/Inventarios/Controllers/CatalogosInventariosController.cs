/*
 * Serves staff catalog endpoints under the api/EnlaceComercialPro route. It returns two JSON lists
 * read through CatalogosInventariosDatos, a Razor page for customer types, and a save endpoint for a customer
 * type's name and percentage. Every data action reads the connection string from the company
 * context and sends any exception through Error500. Saving runs in a fixed order: validate the
 * JSON body, read the current row, log old and new values, then update.
 */
using System.Collections.Concurrent;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using EnlaceComercialPro.Services;
namespace EnlaceComercialPro.Modulos.Inventarios.Controllers;

[Authorize]
[Route("api/EnlaceComercialPro")]
public class CatalogosInventariosController : Controller
{
    private const string MsgError = "Ocurrió un error al procesar la solicitud.";

    private readonly ICompanyContext _companyContext;
    private readonly ILogger<CatalogosInventariosController> _logger;
    
    // Propiedad auxiliar
    private string _connectionString => _companyContext.ConnectionString;

    public CatalogosInventariosController(
        ICompanyContext companyContext,
        ILogger<CatalogosInventariosController> logger)
    {
        _companyContext = companyContext;
        _logger = logger;
    }
	
	
	/// <summary>
	/// This is the shared catch path. The exception goes only to the log, and the client always
	/// gets status 500 with the same generic message, whatever failed.
	/// </summary>
	private IActionResult Error500(Exception ex)
    {
		_logger.LogError(ex,"Catálogos: Error al cargar datos"); 
        return StatusCode(StatusCodes.Status500InternalServerError, new { success = false, message = MsgError });
    }

    [HttpGet("productos/familias")]
    [ModuloActivo("MOD_PRODUCTOS")]
    [Authorize(Policy = "Interno")]
    public async Task<IActionResult> GetFamilias()
    {
        try 
        {
            // Returns whatever CatalogosInventariosDatos.FamiliasAsync yields; GetTiposCliente
            // reads TiposClienteAsync the same way.
            var data = await CatalogosInventariosDatos.FamiliasAsync(_connectionString);
            return Ok(data);
        }
        catch (Exception ex) { return Error500(ex); }
    }
	
	
	
	// --- VISTA ---
    [HttpGet("tipos-cliente")]
    [ModuloActivo("MOD_PRODUCTOS_TIPOS")]
    [Authorize(Policy = "Interno")]
    [RequiresPermission("TiposCliente")]
    public IActionResult TipoCliente()
    {
        ViewData["TituloPagina"] = "Tipos de Cliente (Descuentos)";
        ViewData["RutaModulo"] = "/EnlaceComercialPro/tipos-cliente";
        return View("~/Modulos/Inventarios/Views/TiposCliente.cshtml");
    }



    [HttpGet("tipos-cliente/lista")]
    [ModuloActivo("MOD_PRODUCTOS_TIPOS")]
    [Authorize(Policy = "Interno")]
    [RequiresPermission("TiposCliente")]
    public async Task<IActionResult> GetTiposCliente()
    {
        try 
        {
            var data = await CatalogosInventariosDatos.TiposClienteAsync(_connectionString);
            return Ok(data);
        }
        catch (Exception ex) { return Error500(ex); }
    }

    [HttpPost("tipos-cliente/guardar")]
    [ModuloActivo("MOD_PRODUCTOS_TIPOS")]
    [Authorize(Policy = "Interno")]
    [RequiresPermission("TiposCliente")]
	[ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarTipoCliente([FromBody] JsonElement data)
    {
        try
        {
            // 1. Validación aislada (Cero acoplamiento con HTTP o SQL)
            string? errorMsg = ReglasTipoCliente.Validar(data, out long codigo, out string nombre, out double porc);
            // A non-null message means the body failed validation, so codigo, nombre and porc are
            // used only past this check. The same text is sent under both the mensaje and message
            // keys.
            if (errorMsg != null) 
                return BadRequest(new { success = false, mensaje = errorMsg, message = errorMsg });

            // 2. Consulta previa (Seguridad y Forense)
            var (nombreAnterior, porcAnterior) = await CatalogosInventariosDatos.TipoClienteAsync(_connectionString, codigo);
            
            // The warning records the old and new name and percentage; the user falls back to
            // Desconocido when the identity has no name.
            _logger.LogWarning(
                "AUDITORIA_PRECIOS: Admin '{User}' modificando Tipo Cliente {Codigo}. Estado Actual: '{NombreAnt}' ({PorcAnt}%) -> Nuevo: '{NombreNuevo}' ({PorcNuevo}%)", 
                User.Identity?.Name ?? "Desconocido", codigo, nombreAnterior, porcAnterior, nombre, porc);

            // 3. Ejecución de la actualización mediante CatalogosInventariosDatos
            int filas = await CatalogosInventariosDatos.ActualizarTipoClienteAsync(_connectionString, codigo, nombre, porc);

            // Zero affected rows means no row matched codigo, which is answered as 404 instead of
            // success.
            if (filas == 0) 
                return NotFound(new { success = false, mensaje = "No se encontró el tipo de cliente para actualizar.", message = "No se encontró el tipo de cliente para actualizar." });

            return Ok(new { success = true, mensaje = "Actualizado correctamente" });
        }
        catch (Exception ex) { return Error500(ex); }
    }
}
