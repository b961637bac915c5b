/*
 * Returns one customer's tax and billing profile to internal users as JSON, including the
 * service's warnings and a flag saying whether invoices can be sent. The action checks the
 * caller's role and the id, asks ResumenFiscalServicio for the customer data and summary, and
 * flattens both into one response. Errors are logged with the customer id, and the caller gets a
 * generic message.
 */
using EnlaceComercialPro.Modulos.Ventas.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers;

[Authorize]
[Route("api/EnlaceComercialPro")]
public class ResumenFiscalController : Controller
{
    private readonly ResumenFiscalServicio _servicio;
    private readonly ILogger<ResumenFiscalController> _logger;

    public ResumenFiscalController(ResumenFiscalServicio servicio, ILogger<ResumenFiscalController> logger)
    {
        _servicio = servicio;
        _logger = logger;
    }

    [HttpGet("cliente-resumen-fiscal/{id:long}")]
    [Authorize(Policy = "Interno")]
    public async Task<IActionResult> ClienteResumenFiscal(long id)
    {
        // A missing rol claim becomes an empty string and is let through. Only an explicit Cliente
        // value, compared without regard to case, is refused, on top of the Interno policy.
        var rolUsu = User.Claims.FirstOrDefault(c => c.Type == "rol")?.Value ?? "";
        if (rolUsu.EqualsIgnoreCase("Cliente"))
            return Forbid();

        // The route constraint already ensures id is a long; this check rejects zero and negative
        // values.
        if (id <= 0)
            return BadRequest(new { success = false, message = "Identificador de cliente inválido." });

        try
        {
            var leido = await _servicio.ObtenerAsync(id);
            // A null result means the customer was not found. Otherwise the tuple holds the raw
            // data and the computed summary.
            if (leido is null)
                return NotFound(new { success = false, message = "No se encontró el cliente indicado." });

            var (datos, resumen) = leido.Value;

            return Ok(new
            {
                success = true,
                businessEntityId = id,
                nombre = datos.Nombre,
                rfc = datos.Rfc,
                regimen = resumen.Regimen,
                regimenNombre = resumen.RegimenNombre,
                metodoPago = string.IsNullOrWhiteSpace(datos.MetodoPago) ? null : datos.MetodoPago,
                formaPago = string.IsNullOrWhiteSpace(datos.FormaPago) ? null : datos.FormaPago,
                usoCfdi = string.IsNullOrWhiteSpace(datos.UsoCfdi) ? null : datos.UsoCfdi,
                moneda = string.IsNullOrWhiteSpace(datos.MonedaCodigo) ? "MXN" : datos.MonedaCodigo,
                monedaNombre = datos.MonedaNombre,
                currencyId = datos.CurrencyId,
                salesRepId = datos.SalesRepId,
                blackListStatusId = datos.BlackListStatusId,
                eliminado = datos.Eliminado,
                issues = resumen.Avisos.Select(a => new { tipo = a.Tipo, mensaje = a.Mensaje }),
                puedeEnviar = resumen.PuedeEnviar
            });
        }
        catch (Exception ex)
        {
            // The id is logged as a structured value, and the response body gives no exception
            // details.
            _logger.LogError(ex, "Error consultando resumen fiscal del cliente {ClienteId}", id);
            return StatusCode(500, new { success = false, message = "Error al consultar los datos del cliente." });
        }
    }
}
