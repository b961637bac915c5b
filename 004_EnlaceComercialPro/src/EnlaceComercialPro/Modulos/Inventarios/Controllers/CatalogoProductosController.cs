/*
 * Exposes HTTP endpoints that pass reads and writes of products, tax types and customer-specific
 * prices to CatalogoProductosServicio. Read actions wrap the service's data in JSON. Write actions
 * first validate their input, answering 422 with the validation message, and only then call the
 * service with the current HttpContext. Each write maps the service's result (Ok, Status, Mensaje)
 * onto the response. Every action catches exceptions, logs them and answers 500 with a fixed text,
 * so exception details never reach the response body.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers;

/// <summary>
/// Class-level authorization requires an authenticated user for every action, and each action adds
/// the "Interno" policy on top of it.
/// </summary>
[Authorize]
[Route("api/EnlaceComercialPro")]
public class CatalogoProductosController : Controller
{
    /// <summary>
    /// The only collaborator; all data access is delegated here, and the controller keeps no other
    /// state between requests.
    /// </summary>
    private readonly CatalogoProductosServicio _servicio;
    private readonly ILogger<CatalogoProductosController> _logger;

    public CatalogoProductosController(CatalogoProductosServicio servicio, ILogger<CatalogoProductosController> logger)
    {
        _servicio = servicio;
        _logger = logger;
    }

    /// <summary>
    /// Error de transacción: el mensaje se devuelve en tres claves
    /// (message, mensaje, error).
    /// </summary>
    private IActionResult GuardarError(int status, string mensaje)
        => StatusCode(status, new
        {
            success = false,
            message = mensaje,
            mensaje,
            error = mensaje
        });

    /// <summary>Los productos que devuelve el servicio.</summary>
    [Authorize(Policy = "Interno")]
    [HttpGet("productos/lista")]
    public async Task<IActionResult> GetLista()
    {
        // A failure at any point becomes a 500 with a fixed message, while the exception itself is
        // only logged.
        try
        {
            var productos = await _servicio.ListaAsync();
            // Unlike the other endpoints, the body is the service result itself, with no
            // success/items envelope around it.
            return Ok(productos);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "GetLista falló");
            return StatusCode(StatusCodes.Status500InternalServerError, new
            {
                success = false,
                message = "Error al consultar los productos."
            });
        }
    }

    /// <summary>
    /// Los tipos de impuesto de la empresa con el impuesto por defecto;
    /// conRetencion marca los tipos con retención.
    /// </summary>
    [Authorize(Policy = "Interno")]
    [HttpGet("productos/impuestos")]
    public async Task<IActionResult> GetImpuestosProducto()
    {
        try
        {
            var imp = await _servicio.ImpuestosAsync();

            // conRetencion is worked out per type by membership in imp.ConRetencion; with types 1,
            // 2 and 3 and ConRetencion {2}, only type 2 is sent with true.
            return Ok(new
            {
                success = true,
                defaultId = imp.DefaultId,
                impuestos = imp.Tipos.Select(t => new
                {
                    id = t.Id,
                    nombre = t.Texto,
                    conRetencion = imp.ConRetencion.Contains(t.Id)
                })
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "GetImpuestosProducto falló");
            return StatusCode(StatusCodes.Status500InternalServerError, new
            {
                success = false,
                message = "Error al consultar los impuestos."
            });
        }
    }

    /// <summary>Los precios con cliente de un producto.</summary>
    [Authorize(Policy = "Interno")]
    [RequiresPermission(Perms.ProductosSDK)]
    [HttpGet("productos/{productId:long}/precios-cliente")]
    public async Task<IActionResult> GetPreciosCliente(long productId)
    {
        // The :long route constraint only guarantees a parsable number, so 0 and negative ids
        // reach this point and get a 400 here instead of a service call.
        if (productId <= 0)
        {
            return BadRequest(new { success = false, message = "Producto inválido." });
        }

        try
        {
            var precios = await _servicio.PreciosClienteAsync(productId);
            return Ok(new { success = true, items = precios });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "GetPreciosCliente falló en producto {ProductId}", productId);
            return StatusCode(StatusCodes.Status500InternalServerError, new
            {
                success = false,
                message = "Error al consultar los precios de cliente."
            });
        }
    }

    /// <summary>
    /// Autocompletado de «Añadir precio»: los clientes que devuelve el
    /// servicio para el texto buscado.
    /// </summary>
    [Authorize(Policy = "Interno")]
    [RequiresPermission(Perms.ProductosSDK)]
    [HttpGet("productos/clientes-buscar")]
    public async Task<IActionResult> BuscarClientesPrecio([FromQuery] string? q)
    {
        // A null or whitespace-only query, such as "  ", trims to "" and returns an empty items
        // list without calling the service; otherwise the trimmed text is what gets searched.
        var texto = (q ?? "").Trim();
        if (texto.Length == 0)
        {
            return Ok(new { success = true, items = Array.Empty<object>() });
        }

        try
        {
            var resultados = await _servicio.BuscarClientesAsync(texto);
            return Ok(new { success = true, items = resultados });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "BuscarClientesPrecio falló");
            return StatusCode(StatusCodes.Status500InternalServerError, new
            {
                success = false,
                message = "Error al buscar clientes."
            });
        }
    }

    /// <summary>
    /// Añade o cambia el precio de un cliente en la página de un producto.
    /// </summary>
    [Authorize(Policy = "Interno")]
    [RequiresPermission(Perms.ProductosSDK)]
    [RequiresModule("MOD_PRODUCTOS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL", "MOD_INVENTARIOS")]
    [ValidateAntiForgeryToken]
    [HttpPost("productos/{productId:long}/precios-cliente")]
    public async Task<IActionResult> GuardarPrecioCliente(long productId, [FromBody] PrecioClienteReq req)
    {
        // Static validation runs before any service call and returns an error message, or null
        // when the request passes; a rejected request gets a 422 and never reaches the service.
        var error = ReglasCatalogoProductos.ValidarPrecioCliente(productId, req);
        if (error is not null)
        {
            return GuardarError(StatusCodes.Status422UnprocessableEntity, error);
        }

        try
        {
            // The service returns both the outcome and the product's price list, and that list is
            // sent back as items next to the message.
            var (resultado, precios) = await _servicio.GuardarPrecioClienteAsync(
                productId, req.CustomerId, req.Precio, HttpContext);

            // A failure reported by the service keeps the service's own status code and message
            // instead of being turned into a 500.
            if (resultado.Ok == false)
            {
                return GuardarError(resultado.Status, resultado.Mensaje);
            }

            return Ok(new
            {
                success = true,
                message = resultado.Mensaje,
                items = precios
            });
        }
        catch (Exception ex)
        {
            // The log keeps both ids so a failed save can be traced to a specific product and
            // customer pair.
            _logger.LogError(ex,
                "GuardarPrecioCliente falló: producto {ProductId}, cliente {CustomerId}",
                productId, req.CustomerId);
            return GuardarError(StatusCodes.Status500InternalServerError,
                "Error interno al guardar el precio.");
        }
    }

    /// <summary>
    /// Borra el precio de un cliente en la página de un producto.
    /// </summary>
    [Authorize(Policy = "Interno")]
    [RequiresPermission(Perms.ProductosSDK)]
    [RequiresModule("MOD_PRODUCTOS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL", "MOD_INVENTARIOS")]
    [ValidateAntiForgeryToken]
    [HttpPost("productos/{productId:long}/precios-cliente/{customerId:long}/eliminar")]
    public async Task<IActionResult> EliminarPrecioCliente(long productId, long customerId)
    {
        // Both ids have to be positive; the route constraints accept 0 and negatives, which are
        // answered here with a 422 in the same three-key error shape as the other writes.
        if (productId <= 0 || customerId <= 0)
        {
            return GuardarError(StatusCodes.Status422UnprocessableEntity,
                "No se indicó el producto y el cliente.");
        }

        try
        {
            // As with saving, the updated price list comes back with the outcome and is returned
            // as items.
            var (resultado, precios) = await _servicio.EliminarPrecioClienteAsync(
                productId, customerId, HttpContext);

            if (resultado.Ok == false)
            {
                return GuardarError(resultado.Status, resultado.Mensaje);
            }

            return Ok(new
            {
                success = true,
                message = resultado.Mensaje,
                items = precios
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex,
                "EliminarPrecioCliente falló: producto {ProductId}, cliente {CustomerId}",
                productId, customerId);
            return GuardarError(StatusCodes.Status500InternalServerError,
                "Error interno al eliminar el precio.");
        }
    }

    /// <summary>
    /// Alta o edición del producto.
    /// </summary>
    [Authorize(Policy = "Interno")]
    [RequiresPermission(Perms.ProductosSDK)]
    [RequiresModule("MOD_PRODUCTOS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL", "MOD_INVENTARIOS")]
    [ValidateAntiForgeryToken]
    [HttpPost("productos/guardar")]
    public async Task<IActionResult> Guardar([FromBody] ProductoGuardarReq? req)
    {
        // A missing body or a failed model binding or validation produces one generic message,
        // before the business rules are checked.
        if (req is null || ModelState.IsValid == false)
        {
            return GuardarError(StatusCodes.Status422UnprocessableEntity, "Datos del producto inválidos.");
        }

        // Validar returns an error message or null and outputs capturado; the null-forgiving use
        // of capturado below relies on it being set whenever no error is returned.
        var error = ReglasCatalogoProductos.Validar(req, out var capturado);
        if (error is not null)
        {
            return GuardarError(StatusCodes.Status422UnprocessableEntity, error);
        }

        try
        {
            // The validated copy, not the raw request, is what gets saved.
            var resultado = await _servicio.GuardarAsync(capturado!, HttpContext);
            if (resultado.Ok == false)
            {
                return GuardarError(resultado.Status, resultado.Mensaje);
            }

            // The text is sent under both message and mensaje, and productID carries
            // resultado.ProductId.
            return Ok(new
            {
                success = true,
                message = resultado.Mensaje,
                mensaje = resultado.Mensaje,
                productID = resultado.ProductId
            });
        }
        catch (Exception ex)
        {
            // capturado is used here because the try block is only entered after validation
            // returned no error.
            _logger.LogError(ex, "Guardar falló en producto {ProductId} (código {Codigo})", capturado!.ProductId, capturado.Codigo);
            return GuardarError(StatusCodes.Status500InternalServerError, "Error interno al guardar el producto.");
        }
    }
}
