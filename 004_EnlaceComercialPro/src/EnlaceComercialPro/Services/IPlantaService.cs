/*
 * Manages client plants keyed by client id and plant name: add, rename from the old name to the
 * new one, delete, and list a client's plants.
 */
using EnlaceComercialPro.Models;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Services
{
    public interface IPlantaService
    {
        Task GuardarPlantaAsync(PlantaCliente nuevaPlanta);
        Task EditarPlantaAsync(int clienteId, string nombreAntiguo, string nombreNuevo);
        Task EliminarPlantaAsync(int clienteId, string nombrePlanta);
        Task<IEnumerable<PlantaCliente>> ObtenerPlantasClienteAsync(int clienteId);
    }
}
