/*
 * Exposes HTTP endpoints to create, rename, delete and list a client's plants, open only to users
 * in the Admin, SuperAdmin or Administrador roles. Each action hands its input straight to the
 * IPlantaService received through the constructor and awaits it. A plant is identified by a client
 * id plus a plant name, both taken from the query string, except on creation, where a
 * PlantaCliente comes from the JSON body. Every action catches any exception and turns it into a
 * 500 response whose body is only the exception message.
 */
using System;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Controllers
{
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

        [HttpPost("guardar")]
        public async Task<IActionResult> GuardarPlanta([FromBody] PlantaCliente nuevaPlanta)
        {
            try
            {
                await _plantaService.GuardarPlantaAsync(nuevaPlanta);
                // The 200 body is a small JSON object with a fixed message.
                return Ok(new { mensaje = "Planta guardada" });
            }
            catch (Exception ex)
            {
                // Every exception type maps to the same 500 status, and the caller gets only its
                // message text.
                return StatusCode(500, ex.Message);
            }
        }

        [HttpPut("editar")]
        public async Task<IActionResult> EditarPlanta([FromQuery] int clienteId, [FromQuery] string? nombreAntiguo, [FromQuery] string nombreNuevo)
        {
            try
            {
                await _plantaService.EditarPlantaAsync(clienteId, nombreAntiguo, nombreNuevo);
                return Ok();
            }
            catch (Exception ex)
            {
                return StatusCode(500, ex.Message);
            }
        }

        [HttpDelete("eliminar")]
        public async Task<IActionResult> EliminarPlanta([FromQuery] int clienteId, [FromQuery] string nombrePlanta)
        {
            try
            {
                await _plantaService.EliminarPlantaAsync(clienteId, nombrePlanta);
                return Ok();
            }
            catch (Exception ex)
            {
                return StatusCode(500, ex.Message);
            }
        }

        [HttpGet("listar")]
        public async Task<IActionResult> ListarPlantas([FromQuery] int clienteId)
        {
            try
            {
                var plantas = await _plantaService.ObtenerPlantasClienteAsync(clienteId);
                // The list from the service is serialized as the JSON response body.
                return Ok(plantas);
            }
            catch (Exception ex)
            {
                return StatusCode(500, ex.Message);
            }
        }
    }
}
