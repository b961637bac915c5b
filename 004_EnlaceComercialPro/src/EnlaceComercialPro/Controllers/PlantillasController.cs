/*
 * Lists, downloads, saves and clones HTML template files kept in one fixed folder on disk, for
 * users in the Admin or Gerente roles. Each action carries an absolute route, because the class
 * has no route prefix. Every action that takes a file name passes it through EsRutaSegura, which
 * reduces it to a bare file name and confirms the resolved path stays inside the folder. The
 * actions then check that the file exists before reading or copying it.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using System.IO;
using System.Threading.Tasks;
using System.Linq;
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Controllers
{
    [Authorize(Roles = "Admin,Gerente")]
    [ApiController]
    public class PlantillasController : Controller
    {
        private const string BovedaPath = @"C:\EnlaceComercialPro\Plantillas";

        /// <summary>
        /// Returns false for blank names or when path resolution throws. fullPath is filled before
        /// the prefix check, so callers must ignore it when the result is false.
        /// </summary>
        private static bool EsRutaSegura(string nombre, out string fullPath)
        {
            fullPath = "";
            if (string.IsNullOrWhiteSpace(nombre)) return false;
            
            try
            {
                // The trailing separator keeps a sibling folder such as "Plantillas2" from passing
                // the prefix test.
                string limpiaBoveda = Path.GetFullPath(BovedaPath) + Path.DirectorySeparatorChar;
                // GetFileName drops every directory part. For example, "a/../../x.html" becomes
                // "x.html", so only files directly in the folder are reachable.
                string combinada = Path.GetFullPath(Path.Combine(limpiaBoveda, Path.GetFileName(nombre)));
                fullPath = combinada;
                return combinada.StartsWith(limpiaBoveda, System.StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        [HttpGet("/api/EnlaceComercialPro/gestor-plantillas")]
        public IActionResult GestorPlantillas()
        {
            return View("~/Views/EnlaceComercialPro/GestorPlantillas.cshtml");
        }

        [HttpGet("/api/EnlaceComercialPro/api-plantillas/lista")]
        public IActionResult ListarPlantillas()
        {
            // Only this action creates the folder. A save into a missing folder throws, and the
            // catch returns 400.
            if (!Directory.Exists(BovedaPath))
                Directory.CreateDirectory(BovedaPath);

            // Searches only the top level and returns names without their folder path.
            var archivos = Directory.GetFiles(BovedaPath, "*.html")
                                    .Select(Path.GetFileName)
                                    .ToList();

            return Ok(archivos);
        }

        [HttpGet("/api/EnlaceComercialPro/api-plantillas/descargar")]
        public async Task<IActionResult> DescargarPlantilla([FromQuery] string archivo)
        {
            if (!EsRutaSegura(archivo, out string fullPath))
                return BadRequest("Archivo no válido o fuera de la bóveda autorizada.");

            if (!System.IO.File.Exists(fullPath))
                return NotFound("El archivo no existe.");

            var content = await System.IO.File.ReadAllTextAsync(fullPath);
            // Sent as text/plain, so the HTML arrives as text rather than as a rendered page.
            return Content(content, "text/plain");
        }

        [HttpPost("/api/EnlaceComercialPro/api-plantillas/guardar")]
        public async Task<IActionResult> GuardarPlantilla([FromBody] GuardarPlantillaReq req)
        {
            if (req == null || !EsRutaSegura(req.Nombre, out string fullPath))
                return BadRequest("Archivo no válido o fuera de la bóveda autorizada.");

            try
            {
                // Creates the file or overwrites an existing one, and writes an empty file when
                // Contenido is null. The name is not forced to end in .html, so a file saved
                // without that extension is left out of the listing.
                await System.IO.File.WriteAllTextAsync(fullPath, req.Contenido ?? "", System.Text.Encoding.UTF8);
                return Ok(new { success = true });
            }
            catch (System.Exception ex)
            {
                return BadRequest("Error al escribir archivo en bóveda: " + ex.Message);
            }
        }

        [HttpPost("/api/EnlaceComercialPro/api-plantillas/clonar")]
        public IActionResult ClonarPlantilla([FromBody] ClonarPlantillaReq req)
        {
            if (req == null || string.IsNullOrEmpty(req.Origen) || string.IsNullOrEmpty(req.Destino))
                return BadRequest("Archivos no válidos.");
            
            string destn = req.Destino;
            // For example, "copia" becomes "copia.html", while "Copia.HTML" is kept as is.
            if (!destn.EndsWith(".html", System.StringComparison.OrdinalIgnoreCase)) destn += ".html";

            // Only the destination gets the extension, so Origen must already name the exact file.
            if (!EsRutaSegura(req.Origen, out string origenPath) || !EsRutaSegura(destn, out string destinoPath))
                return BadRequest("Archivos no válidos o fuera de la bóveda autorizada.");

            if (!System.IO.File.Exists(origenPath))
                return NotFound("El archivo origen no existe.");

            // Refuses to overwrite. File.Copy without the overwrite flag would also throw here,
            // which the catch reports as 400.
            if (System.IO.File.Exists(destinoPath))
                return BadRequest("Ya existe un archivo con el nombre destino.");

            try
            {
                System.IO.File.Copy(origenPath, destinoPath);
                return Ok(new { success = true });
            }
            catch (System.Exception ex)
            {
                return BadRequest("Error al clonar archivo: " + ex.Message);
            }
        }
    }
}
