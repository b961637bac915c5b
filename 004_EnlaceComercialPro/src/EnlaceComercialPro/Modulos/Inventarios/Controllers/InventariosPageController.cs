/*
 * Serves the product and kardex pages and two JSON lookups that delegate to
 * ProductosAyudasServicio. Both lookups pass the query value as given, reject it when blank, call
 * the service and map its result enum to an HTTP status. Unexpected exceptions are logged and
 * answered with 500 and a fixed message, so no exception detail reaches the client.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using SynoBex.Modulos.Inventarios.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers;

[Authorize]
[Route("api/EnlaceComercialPro")]
public class InventariosPageController : Controller
{
    private readonly ProductosAyudasServicio _ayudas;
    private readonly ILogger<InventariosPageController> _logger;

    public InventariosPageController(ProductosAyudasServicio ayudas, ILogger<InventariosPageController> logger)
    {
        _ayudas = ayudas;
        _logger = logger;
    }
    [HttpGet("productos")]
    [ModuloActivo("MOD_PRODUCTOS")]
    [RequiresModule("MOD_INVENTARIOS", "MOD_COMERCIAL")]
    [Authorize(Policy = "Interno")]
    public IActionResult VistaProductos()
    {
        ViewData["RutaModulo"] = "/api/EnlaceComercialPro/productos";
        return View("~/Modulos/Inventarios/Views/Productos.cshtml");
    }
	
	[HttpGet("kardex")]
    [RequiresPermission("Reportes.Kardex")]
    public IActionResult Kardex()
    {
        ViewData["RutaModulo"] = "/api/EnlaceComercialPro/kardex";
        // The flag is set as the string "true", not a boolean, for the view to read.
        ViewBag.evitarCargaMenu = "true";
        return View("~/Modulos/Inventarios/Views/Kardex.cshtml");
    }
	
	[HttpGet("productos/existencia")]
    [Authorize(Policy = "Interno")]
    public async Task<IActionResult> GetExistencia(string? codigo)
    {
        // The null check turns a missing code into an empty string, so the blank check catches
        // null, empty and whitespace-only input. The service receives the raw query value.
        var productoEntrada = codigo ?? "";
        if (string.IsNullOrWhiteSpace(productoEntrada))
            return BadRequest(new { success = false, message = "Debe indicar un código de producto." });

        try
        {
            var (resultado, existencia) = await _ayudas.ExistenciaAsync(productoEntrada);

            // Only Ok returns the stock figure. An invalid provider response maps to 503, and
            // every other result value falls through to 400.
            return resultado switch
            {
                ResultadoExistencia.Ok => Ok(new { success = true, existencia }),
                ResultadoExistencia.RespuestaInvalida => StatusCode(StatusCodes.Status503ServiceUnavailable,
                    new { success = false, message = "La respuesta del proveedor de inventarios no tuvo un formato válido." }),
                _ => BadRequest(new { success = false, message = "No se pudo determinar la existencia del producto." })
            };
        }
        catch (Exception ex)
        {
            // The code is logged with the exception so the failing lookup can be identified.
            _logger.LogError(ex, "productos/existencia falló para '{Producto}'", productoEntrada);
            return StatusCode(StatusCodes.Status500InternalServerError,
                new { success = false, message = "No se pudo consultar la existencia. Intente más tarde." });
        }
    }

    /// <summary>
    /// Requests to this action are throttled under the HeavyOpPolicy rate-limiting policy.
    /// </summary>
    [HttpGet("productos/sugerir-sat")]
    [Authorize(Policy = "Interno")]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> SugerirClaveSat([FromQuery] string? producto)
    {
        // Enforce Guard Clauses: la validación de la consulta SIEMPRE va antes
        // de cualquier invocación que dependa de la misma.
        var nombre = producto ?? "";
        // Blank input returns 400 before the rate-limited service call is made.
        if (string.IsNullOrWhiteSpace(nombre))
            return BadRequest(new { success = false, message = "Debe indicar un nombre de producto." });

        try
        {
            var (resultado, sugerencias) = await _ayudas.SugerirClaveSatAsync(nombre);

            // On Ok, each suggestion is projected to an object with only clave and descripcion.
            // IaNoDisponible and any other result both give 503 and differ only in the message.
            return resultado switch
            {
                ResultadoSugerencia.Ok => Ok(sugerencias.Select(s => new { clave = s.Clave, descripcion = s.Descripcion })),
                ResultadoSugerencia.IaNoDisponible => StatusCode(StatusCodes.Status503ServiceUnavailable,
                    new { success = false, message = "El motor de sugerencias de IA no está disponible." }),
                _ => StatusCode(StatusCodes.Status503ServiceUnavailable,
                    new { success = false, message = "El servicio de sugerencias externo no pudo resolver la consulta." })
            };
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "productos/sugerir-sat falló");
            return StatusCode(StatusCodes.Status500InternalServerError,
                new { success = false, message = "No se pudieron obtener sugerencias. Intente más tarde." });
        }
    }
}
