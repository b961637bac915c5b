/*
 * Accepts a multipart form from an admin role, checks the destination address and converts the
 * uploaded files, then hands everything to the mail service. The response reuses whatever status
 * code and body that service chose. Checks stop at the first failure with a 400 carrying a
 * message, so the service is reached only with an address that passed ValidarCorreo and an
 * attachment list that was converted successfully.
 */
using EnlaceComercialPro.Modulos.Finanzas.Servicios;
using SynoBex.Modulos.Finanzas.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    /// <summary>
    /// Envía por correo el contra-recibo al cliente vía ContraReciboCorreoServicio.
    /// </summary>
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [ApiController]
    [Route("api/email")]
    public class ContraReciboCorreoController : ControllerBase
    {
        private readonly ContraReciboCorreoServicio _svc;

        /// <summary>
        /// Bound from form fields. The empty-string defaults keep To and MensajePersonalizado
        /// non-null when a field is absent, and ComprimirAdjuntos stays true unless the form sends
        /// false.
        /// </summary>
        public class SendContraReciboRequest
        {
            public int AccountId { get; set; }
            public string To { get; set; } = "";
            public string MensajePersonalizado { get; set; } = "";
            public bool ComprimirAdjuntos { get; set; } = true;
            public List<IFormFile> Adjuntos { get; set; } = new();
        }

        public ContraReciboCorreoController(ContraReciboCorreoServicio svc) => _svc = svc;

        // Adjuntos llegan por multipart/form-data (binding desde [FromForm] List<IFormFile>).
        // RequestSizeLimit/RequestFormLimits admiten hasta 100 MB.
        [HttpPost("enviar-contrarecibo/{id}")]
        [ValidateAntiForgeryToken]
        [RequestSizeLimit(104857600)]
        [RequestFormLimits(MultipartBodyLengthLimit = 104857600)]
        public async Task<IActionResult> EnviarContraRecibo(int id, [FromForm] SendContraReciboRequest req)
        {
            if (req == null) return BadRequest(new { message = "Solicitud inválida" });

            // A null return means the address is acceptable; any other value is the message sent
            // back in the 400.
            var errorCorreo = ReglasContraReciboCorreo.ErrorDestino(req.To);
            if (errorCorreo != null)
                return BadRequest(new { message = errorCorreo });

            // Failure is signalled by a null list rather than an empty one, and the paired error
            // text becomes the 400 message.
            var (adjuntos, error) = await ContraReciboCorreoServicio.LeerAdjuntosAsync(req.Adjuntos);
            if (adjuntos == null) return BadRequest(new { message = error });

            // The address is trimmed only after validation of the raw value. The route id selects
            // the contra-recibo, while AccountId comes from the form body.
            var resultado = await _svc.EnviarAsync(id, req.AccountId, req.To.Trim(),
                req.MensajePersonalizado, req.ComprimirAdjuntos, adjuntos, HttpContext);
            // Both success and failure codes come from resultado.Estado, so this action never
            // picks a status of its own.
            return StatusCode(resultado.Estado, resultado.Cuerpo);
        }
    }
}
