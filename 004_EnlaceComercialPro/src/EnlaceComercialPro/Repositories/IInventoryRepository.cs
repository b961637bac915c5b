/*
 * Declares data access for global stock, warehouse movements, physical inventory counts,
 * branch-to-branch transfers, and a database trigger that can be installed, queried and toggled.
 * Count and transfer operations key on a branch id (sucursalId), a document id or a transfer id,
 * and several record the acting user.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Repositories
{
    public interface IInventoryRepository
    {
        Task<IEnumerable<InventarioGlobalRow>> GetInventarioGlobalAsync();
        Task<IEnumerable<MovimientoAlmacenRow>> GetMovimientosAlmacenAsync();
        /// <summary>
        /// Returns an int, unlike the bool from the IInventoryService method of the same name.
        /// </summary>
        Task<int> IsAlmacenCongeladoAsync(int sucursalId);
        Task<bool> IsTriggerEnabledAsync();
        /// <summary>
        /// The tuple items are unnamed; callers read them by position.
        /// </summary>
        Task<(bool, bool)> IsTriggerInstalledAndEnabledAsync();
        Task ToggleTriggerAsync(bool enable);
        Task InstalarTriggersAsync();
        /// <summary>
        /// bloqueoEstricto defaults to false when callers omit it.
        /// </summary>
        Task<int> IniciarInventarioFisicoAsync(int sucursalId, string usuario, bool bloqueoEstricto = false);
        Task CerrarInventarioFisicoAsync(int sucursalId, string usuario);
        Task<bool> InyectarConteoInventarioAsync(int documentId, List<ConteoItemDto> items);
        Task<IEnumerable<ConteoActivoRow>> GetInventarioActualAsync(int sucursalId);
        Task<ResultadoInventarioFisico> AplicarInventarioFisicoAsync(int sucursalId, string usuario);
        Task<IEnumerable<HistorialInventarioRow>> GetHistorialInventarioAsync();
        Task<IEnumerable<DetalleDocumentoRow>> GetDetalleDocumentoAsync(int documentId);
        Task<int> CrearTraspasoAsync(POS_Traspaso traspaso);
        /// <summary>
        /// comoDestino defaults to true when omitted.
        /// </summary>
        Task<IEnumerable<POS_Traspaso>> GetTraspasosAsync(int sucursalId, bool comoDestino = true);
        Task<POS_Traspaso> GetTraspasoDetalleAsync(int traspasoId);
        /// <summary>
        /// detalles is optional and nullable, so the state can change without sending line details.
        /// </summary>
        Task<bool> ActualizarEstadoTraspasoAsync(int traspasoId, string estado, string usuario, List<POS_TraspasoDetalle>? detalles = null);
    }
}
