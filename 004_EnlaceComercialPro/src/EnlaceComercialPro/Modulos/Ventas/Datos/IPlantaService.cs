/*
 * Keeps a client's plants: add, rename by old name, delete by id, and list; parameters mark
 * incoming names as normalized.
 */
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Modulos.Ventas.Datos
{
    public interface IPlantaService
    {
        const int MaxLongitudNombre = Servicios.PlantaReglas.LargoMaximo;
        Task GuardarPlantaAsync(int clienteId, string nombreNormalizado);
        Task<int> EditarPlantaAsync(int clienteId, string nombreAntiguo, string nombreNuevoNormalizado);
        Task<int> EliminarPlantaAsync(int clienteId, int idPlanta);
        Task<IEnumerable<PlantaCliente>> ObtenerPlantasClienteAsync(int clienteId);
    }
}
