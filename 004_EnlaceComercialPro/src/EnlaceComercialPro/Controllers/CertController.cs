using System;
using System.IO;
using EnlaceComercialPro.Services.Security;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Controllers
{
    /// <summary>
    /// Endpoint publico para que el usuario descargue el certificado de
    /// confianza local e instale en su maquina. Sin esto el navegador sigue
    /// mostrando "Aviso: conexion no confiable" aunque el cert exista.
    /// Sin auth: el cert PUBLICO no es secreto (la llave privada esta aparte).
    /// </summary>
    [ApiController]
    [Route("ca-install.cer")]
    [AllowAnonymous]
    public class CertController : ControllerBase
    {
        /// <summary>
        /// Anonymous on purpose: only the public certificate is served, and the user must install
        /// it before the browser trusts the local HTTPS endpoint.
        /// </summary>
        [HttpGet]
        public IActionResult Download()
        {
            try
            {
                byte[] bytes = HttpsCertManager.GetPublicCertBytes();
                // The machine name in the file name keeps certificates downloaded from different
                // hosts apart.
                string fileName = "EnlaceComercialPro-" + Environment.MachineName + ".cer";
                Response.Headers["Content-Disposition"] = $"attachment; filename=\"{fileName}\"";
                return File(bytes, "application/x-x509-ca-cert", fileName);
            }
            catch (Exception ex)
            {
                return StatusCode(500, "No se pudo generar el certificado: " + ex.Message);
            }
        }
    }
}
