/*
 * Handles a business customer's plants under api/plantas: it creates, renames, deletes and lists
 * them, and each action hands the work to the injected plant service. Input checks run before the
 * service is called, so bad input returns a 400 and storage is never touched. Any exception from
 * the service is logged through AuditoriaHelper, and the caller gets only a generic 500 message.
 */
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
    /// <summary>
    /// A user needs any one of the three listed roles. Because of [ApiController], a body that
    /// cannot be bound is rejected with a 400 before the action runs.
    /// </summary>
    [Route("api/plantas")]
    [ApiController]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    public class PlantasController : ControllerBase
    {
        private readonly IPlantaService _plantaService;

        public PlantasController(IPlantaService plantaService)
        {
            _plantaService = plantaService;
        }

        /// <summary>
        /// Create and edit share this 400 response, so the length limit shown to the caller always
        /// comes from IPlantaService.MaxLongitudNombre.
        /// </summary>
        private BadRequestObjectResult NombreInvalido() =>
            BadRequest(new { mensaje =
                $"El nombre de la planta es requerido y no puede exceder los {IPlantaService.MaxLongitudNombre} caracteres." });

        // 1. Guardar Nueva Planta
        [HttpPost("guardar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarPlanta([FromBody] PlantaCliente nuevaPlanta)
        {
            if (nuevaPlanta == null)
                return BadRequest(new { mensaje = "Payload inválido." });

            // A null result from Normalizar is the only signal of an unacceptable name. The
            // normalized value, not the raw input, is what gets saved.
            var nombre = nuevaPlanta.NombrePlanta.Normalizar();
            if (nombre == null)
                return NombreInvalido();

            try
            {
                // Only the posted object's IdPlanta and the cleaned name reach the service. Its
                // other properties are not passed on.
                await _plantaService.GuardarPlantaAsync(nuevaPlanta.IdPlanta, nombre);
                return Ok(new { mensaje = "Planta guardada correctamente." });
            }
            catch (Exception ex)
            {
                AuditoriaHelper.RegistrarExcepcion(HttpContext, ex, "Plantas", "Alta de nueva planta");
                return StatusCode(500, AuditoriaHelper.MensajeErrorInterno);
            }
        }

        // 2. Editar Planta Existente
        [HttpPut("editar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EditarPlanta([FromQuery] int clienteId, [FromQuery] string nombreAntiguo, [FromQuery] string nombreNuevo)
        {
            // The old name is only checked for blank because it is passed on as given. The new
            // name goes through Normalizar, as on create.
            if (string.IsNullOrWhiteSpace(nombreAntiguo))
                return BadRequest(new { mensaje = "El nombre de la planta actual no puede estar vacío o ser nulo." });
            var nombreNormalizado = nombreNuevo.Normalizar();
            if (nombreNormalizado == null)
                return NombreInvalido();

            try
            {
                // The service returns the number of affected rows. Zero means no plant matched
                // that client and old name, and the caller gets a 404.
                var filas = await _plantaService.EditarPlantaAsync(clienteId, nombreAntiguo, nombreNormalizado);
                return filas == 0
                    ? NotFound(new { mensaje = "No se encontró la planta indicada." })
                    : Ok();
            }
            catch (Exception ex)
            {
                AuditoriaHelper.RegistrarExcepcion(HttpContext, ex, "Plantas", "Edición de planta");
                return StatusCode(500, AuditoriaHelper.MensajeErrorInterno);
            }
        }

        // 3. Eliminar Planta
        [HttpDelete("eliminar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarPlanta([FromQuery] int clienteId, [FromQuery] int idPlanta)
        {
            // Ids of zero or below are rejected here. A positive id that matches nothing comes
            // back as zero rows and becomes a 404.
            if (idPlanta <= 0) return BadRequest(new { mensaje = "Identificador de planta inválido." });

            try
            {
                var filas = await _plantaService.EliminarPlantaAsync(clienteId, idPlanta);
                return filas == 0
                    ? NotFound(new { mensaje = "No se encontró la planta indicada." })
                    : Ok();
            }
            catch (Exception ex)
            {
                // The audit label records this as a logical removal. As with edit, the row count
                // alone decides between 404 and 200.
                AuditoriaHelper.RegistrarExcepcion(HttpContext, ex, "Plantas", "Eliminación lógica de planta");
                return StatusCode(500, AuditoriaHelper.MensajeErrorInterno);
            }
        }

        // 4. Listar Plantas de un Cliente
        [HttpGet("listar")]
        public async Task<IActionResult> ListarPlantas([FromQuery] int clienteId)
        {
            try
            {
                // This read needs no anti-forgery token, unlike the three writes. The clienteId
                // reaches the service without a range check.
                var plantas = await _plantaService.ObtenerPlantasClienteAsync(clienteId);
                return Ok(plantas);
            }
            catch (Exception ex)
            {
                AuditoriaHelper.RegistrarExcepcion(HttpContext, ex, "Plantas", "Lectura de plantas del cliente");
                return StatusCode(500, AuditoriaHelper.MensajeErrorInterno);
            }
        }
    }
}
