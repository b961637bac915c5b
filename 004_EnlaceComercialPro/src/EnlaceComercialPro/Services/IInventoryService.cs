/*
 * Service layer over inventory locking, trigger installation, physical-count application and count
 * injection. Most operations act on one branch, several record the acting user, and the
 * frozen-warehouse check comes back as a bool.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Services
{
    public interface IInventoryService
    {
        Task<TriggerStatusResult> GetTriggerStatusAsync(int sucursalId);
        /// <summary>
        /// action arrives as a string, and its accepted values are defined by implementations.
        /// </summary>
        Task<TriggerStatusResult> ToggleInventoryLockAsync(string action, int sucursalId, string usuario);
        Task InstalarTriggersAsync(string usuario);
        Task<ResultadoInventarioFisico> AplicarInventarioAsync(int sucursalId, string usuario);
        
        Task<bool> InyectarConteoAsync(int documentId, List<ConteoItemDto> items);
        Task<bool> IsAlmacenCongeladoAsync(int sucursalId);
    }
}
