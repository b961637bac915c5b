/*
 * Exposes onboarding-document endpoints under api/EnlaceComercialPro/empleados: an AI status
 * query, data extraction from one uploaded image or PDF, and splitting one PDF into documents. The
 * upload actions copy the form file into a byte array, verify its signature and hand the bytes to
 * AltaDocumentosServicio. The status code and body the service returns are sent back unchanged.
 * Every action needs the Interno policy, one of the listed permissions and an active module.
 * Uploads also need an anti-forgery token, pass through the UploadPolicy rate limiter and are
 * capped at 20,000,000 request bytes.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;

namespace EnlaceComercialPro.Modulos.Personal.Controllers
{
    /// <summary>
    /// Familia /extraer-documento y /separar-pdf (localización Empleados).
    /// Fachada delgada sobre AltaDocumentosServicio.
    /// </summary>
    [Authorize]
    [Route("api/EnlaceComercialPro/empleados")]
    public class AltaDocumentosController : Controller
    {
        /// <summary>
        /// Performs the validation, extraction and splitting; the actions here only adapt HTTP
        /// input and output around it.
        /// </summary>
        private readonly AltaDocumentosServicio _alta;
        private readonly ILogger<AltaDocumentosController> _log;

        public AltaDocumentosController(AltaDocumentosServicio alta, ILogger<AltaDocumentosController> log)
        {
            _alta = alta;
            _log = log;
        }

        /// <summary>
        /// Answers 200 with whatever EstadoIa reports, and it does so even when IaHabilitada is
        /// false.
        /// </summary>
        [Authorize(Policy = "Interno")]
        [RequiresPermission("Nomina", "Empleados.Alta", "Empleados.Expedientes")]
        [ModuloActivo("MOD_EMPLEADOS", "MOD_RRHH_GRP")]
        [HttpGet("ia-status")]
        public IActionResult EmpleadosIaStatus() => Ok(_alta.EstadoIa());

        [Authorize(Policy = "Interno")]
        [RequiresPermission("Nomina", "Empleados.Alta", "Empleados.Expedientes")]
        [EnableRateLimiting("UploadPolicy")]
        [ModuloActivo("MOD_EMPLEADOS", "MOD_RRHH_GRP")]
        [HttpPost("extraer-documento")]
        [ValidateAntiForgeryToken]
        [RequestSizeLimit(20_000_000)]
        public async Task<IActionResult> ExtraerDocumentoEmpleado([FromForm] IFormFile documento)
        {
            // This check runs before the file is read, so with AI disabled no upload is buffered
            // and the caller gets 501 with iaNoDisponible set.
            if (!_alta.IaHabilitada)
                return StatusCode(501, new { success = false, error = "Modo IA desactivado en configuración.", iaNoDisponible = true });

            // Only the length and the declared content type are checked here. A missing file
            // arrives as length 0 with a null type, and the returned flags choose the image or PDF
            // branch below.
            var (err, esPdf, esImagen) = ReglasDocumentoAlta.RevisarArchivo(documento?.Length ?? 0, documento?.ContentType);
            if (err != null) return BadRequest(new { success = false, error = err });

            byte[] datos;
            try
            {
                // The whole upload is buffered in memory, so the request size limit also bounds
                // this array.
                using var ms = new MemoryStream();
                await documento!.CopyToAsync(ms);
                datos = ms.ToArray();
            }
            catch (Exception ex)
            {
                // The exception is logged server-side, while the client receives only a generic
                // message.
                _log.LogError(ex, "Error leyendo archivo cargado");
                return StatusCode(StatusCodes.Status500InternalServerError, new { success = false, error = "Error al leer el archivo." });
            }

            // Images are checked on their actual bytes as well as on the declared content type.
            if (esImagen && ReglasDocumentoAlta.TipoImagenReal(datos) == null)
                return BadRequest(new { success = false, error = "La imagen no es válida o está dañada." });

            var nombreOrden = "";
            if (esPdf)
            {
                // For a PDF the signature check also gives the type passed to ExtraerAsync; an
                // image is passed the type its own bytes show.
                var firmado = ReglasDocumentoAlta.EsPdfValido(datos) ? "application/pdf" : null;
                if (firmado == null) return BadRequest(new { success = false, error = "El archivo PDF no es válido (firma no reconocida)." });
                nombreOrden = firmado;
            }

            var (statusCode, body) = await _alta.ExtraerAsync(datos, esPdf, esPdf ? nombreOrden : ReglasDocumentoAlta.TipoImagenReal(datos));
            return StatusCode(statusCode, body);
        }

        [Authorize(Policy = "Interno")]
        [RequiresPermission("Nomina", "Empleados.Alta", "Empleados.Expedientes")]
        [EnableRateLimiting("UploadPolicy")]
        [ModuloActivo("MOD_EMPLEADOS", "MOD_RRHH_GRP")]
        [HttpPost("separar-pdf")]
        [ValidateAntiForgeryToken]
        [RequestSizeLimit(20_000_000)]
        public async Task<IActionResult> SepararPdfEmpleado([FromForm] IFormFile documento, [FromForm] string grupos)
        {
            // This action checks size directly against ReglasDocumentoAlta.MaxBytes. It does not check the
            // content type or whether AI is enabled.
            if (documento == null || documento.Length == 0 || documento.Length > ReglasDocumentoAlta.MaxBytes)
                return BadRequest(new { success = false, error = "Archivo faltante, vacío o demasiado grande (máx. 20 MB)." });

            byte[] datos;
            try
            {
                using var ms = new MemoryStream();
                await documento.CopyToAsync(ms);
                datos = ms.ToArray();
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error leyendo archivo para separar");
                return StatusCode(StatusCodes.Status500InternalServerError, new { success = false, error = "Error al leer el archivo." });
            }
            // The byte signature alone decides whether the upload is accepted.
            if (!ReglasDocumentoAlta.EsPdfValido(datos))
                return BadRequest(new { success = false, error = "El archivo no es un PDF válido (firma no reconocida)." });

            // grupos goes to Separar unparsed, and the split runs synchronously inside the
            // request.
            var (statusCode, body) = _alta.Separar(datos, grupos);
            // The attachment header is set only on success and is built from the uploaded file
            // name with "documentos"; error bodies are sent without it.
            if (statusCode == StatusCodes.Status200OK)
                Response.Headers["Content-Disposition"] = new Microsoft.Net.Http.Headers.ContentDispositionHeaderValue("inline") { FileNameStar = "documentos_" + Path.GetFileName(documento.FileName) }.ToString();
            return StatusCode(statusCode, body);
        }
    }
}
