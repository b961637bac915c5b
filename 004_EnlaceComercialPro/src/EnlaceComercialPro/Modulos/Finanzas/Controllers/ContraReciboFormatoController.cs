/*
 * Serves a contra-recibo's summary as JSON and its printable form as PDF or HTML, both through
 * ContraReciboFormatoServicio. Each call passes ClientePermitido as a callback, so the service can
 * load the record and then ask whether its owner may be seen by the current user. The answer comes
 * back as an AccesoContraRecibo value. A missing record and someone else's record are handled
 * differently: the JSON endpoint returns 404 or 403, while printing returns an HTML error page
 * with status 200, or 403.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Finanzas.Servicios;
using SynoBex.Modulos.Finanzas.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    // Un ClientePP solo ve su propio contra-recibo.
    [Authorize]
    [Route("api/EnlaceComercialPro")]
    public class ContraReciboFormatoController : Controller
    {
        private readonly ContraReciboFormatoServicio _servicio;
        private readonly ILogger<ContraReciboFormatoController> _logger;

        public ContraReciboFormatoController(ContraReciboFormatoServicio servicio,
            ILogger<ContraReciboFormatoController> logger)
        {
            _servicio = servicio;
            _logger = logger;
        }

        /// <summary>
        /// Users outside the ClientePP role pass for any owner. A ClientePP passes only when their
        /// claims yield a client id equal to dueno, so a missing id denies access. Example: yo = 42
        /// and dueno = 42 gives true, while dueno = 7 gives false.
        /// </summary>
        private bool ClientePermitido(long dueno)
        {
            if (!User.IsInRole("ClientePP")) return true;
            var yo = User.GetClienteId();
            return yo.HasValue && dueno == yo.Value;
        }

        // Endpoint del modal de resumen de factura (facturas.js): consumido como JSON.
        [HttpGet("obtener-info-contrarecibo/{id}")]
        public async Task<IActionResult> GetInfoContraRecibo(int id)
        {
            try
            {
                var (acceso, info) = await _servicio.InfoAsync(id, ClientePermitido);
                if (acceso == AccesoContraRecibo.NoExiste)
                    return NotFound(new { mensaje = "Contra-recibo no encontrado" });
                // A null info is also answered with Forbid, which guards the property reads below
                // against null.
                if (acceso == AccesoContraRecibo.Ajeno || info == null) return Forbid();

                return Ok(new
                {
                    existe = true,
                    idContraRecibo = id,
                    clienteId = info.ClienteId,
                    nombreCliente = info.NombreCliente,
                    fechaCR = info.FechaCR,
                    totalCR = info.Total,
                    facturas = info.Facturas
                });
            }
            catch (Exception ex)
            {
                // Errors here go through RegistrarError on the HttpContext, whereas the print
                // action writes to _logger.
                HttpContext.RegistrarError(ex, "ContraRecibo", "obtener-info-contrarecibo");
                return StatusCode(500, new { success = false, message = "Error interno del servidor" });
            }
        }

        [HttpGet("imprimir-formato/{id}")]
        public async Task<IActionResult> ImprimirFormato(int id)
        {
            try
            {
                var (acceso, fmt) = await _servicio.FormatoAsync(id, ClientePermitido);
                if (acceso == AccesoContraRecibo.NoExiste)
                    return Content($"<html><body style='font-family:Arial'><h2>Error</h2><p>No se encontró el contra-recibo {id}.</p></body></html>");
                if (acceso == AccesoContraRecibo.Ajeno || fmt == null) return Forbid();

                // An empty byte array counts as no PDF and falls through to the HTML in fmt.Html.
                if (fmt.Pdf != null && fmt.Pdf.Length > 0)
                {
                    // With inline disposition the browser displays the PDF instead of downloading
                    // it, and for id 15 it suggests the name ContraRecibo_15.pdf.
                    Response.Headers["Content-Disposition"] = $"inline; filename=ContraRecibo_{id}.pdf";
                    return File(fmt.Pdf, "application/pdf");
                }
                // PDF no disponible → vista HTML.
                return Content(fmt.Html, "text/html; charset=utf-8");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error generando formato de impresión para contra-recibo");
                // ContentResult without a StatusCode is sent as 200, so the print window shows
                // this readable page instead of an error status.
                return Content("<html><body style='font-family:Arial'><h2>Error</h2><p>No se pudo generar el formato de impresión.</p></body></html>");
            }
        }
    }
}
