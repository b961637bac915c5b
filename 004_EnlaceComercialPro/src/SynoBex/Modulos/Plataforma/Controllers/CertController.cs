/*
 * Lets an unauthenticated phone download the local root certificate at /ca-install.cer.
 * CertificadoAutofirma supplies the certificate bytes and the file name. Any failure is logged and
 * answered with a 500 and a short message.
 */
using System;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace SynoBex.Modulos.Plataforma.Controllers
{
    /// <summary>
    /// Entrega el certificado raíz local para instalar en el dispositivo móvil.
    /// GET /ca-install.cer
    /// </summary>
    [ApiController]
    [AllowAnonymous] // IMPORTANTÍSIMO: el móvil no viene autenticado
    [Route("ca-install.cer")]
    public class CertController : ControllerBase
    {
        [HttpGet]
        public IActionResult Download()
        {
            try
            {
                // Any exception thrown while getting the certificate is caught below, so the phone
                // gets a 500 rather than an unhandled error.
                var (bytes, nombre) = CertificadoAutofirma.LeerMovawCertOCrear();

                Response.Headers["Content-Disposition"] = $"attachment; filename=\"{nombre}\"";

                // Content-Type estándar para certificados.
                return File(
                    fileContents: bytes,
                    contentType: "application/pkix-cert",
                    fileDownloadName: nombre
                );
            }
            catch (Exception ex)
            {
                LogErrores.Excepcion(HttpContext, ex, "CertDownload", "Fallo entregando CA raíz MOVAW");
                // Exception details go only to the log, so the client sees a fixed message.
                return StatusCode(StatusCodes.Status500InternalServerError, "No se pudo entregar la CA raíz.");
            }
        }
    }
}
