/*
 * Applies the rules for a branch's physical-inventory lock on top of IInventoryRepository, which
 * does the database work. Turning the lock on switches the lock trigger on and opens an inventory
 * document, and turning it off switches the trigger off and closes the document. A branch counts
 * as frozen when the repository returns a document id above zero. Status and toggle calls return
 * TriggerStatusResult values that carry, in order, enabled, the document id and installed.
 * TrialRegistration is a separate plain data holder.
 */
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Repositories;

namespace EnlaceComercialPro.Services
{
    public class InventoryService : IInventoryService
    {
        private readonly IInventoryRepository _repo;

        public InventoryService(IInventoryRepository repo)
        {
            _repo = repo;
        }

        public async Task<TriggerStatusResult> GetTriggerStatusAsync(int sucursalId)
        {
            var (installed, enabled) = await _repo.IsTriggerInstalledAndEnabledAsync();

            if (!installed)
            {
                // El trigger no está instalado en esta empresa. No se permite activarlo,
                // pero reportamos el estado claramente para que la UI no use suposiciones.
                return new TriggerStatusResult(false, 0, false, "El trigger de bloqueo no está instalado en esta empresa. Usa 'Instalar trigger' para crearlo.");
            }

            int documentId = 0;
            // The open document is looked up only while the trigger is enabled; otherwise the
            // reported id stays 0.
            if (enabled)
            {
                documentId = await _repo.IsAlmacenCongeladoAsync(sucursalId);
            }
            return new TriggerStatusResult(enabled, documentId, true);
        }

        public async Task InstalarTriggersAsync(string usuario)
        {
            await _repo.InstalarTriggersAsync();
        }




        public async Task<TriggerStatusResult> ToggleInventoryLockAsync(string action, int sucursalId, string usuario)
        {
            // Only the exact lowercase strings "enable" and "disable" are accepted.
            if (action != "enable" && action != "disable")
            {
                throw new ArgumentException("Acción inválida. Use 'enable' o 'disable'.");
            }

            int documentId = 0;

            if (action == "enable")
            {
                var (installed, enabled) = await _repo.IsTriggerInstalledAndEnabledAsync();
                // If the trigger is already on and the branch already has an open document, that
                // document is returned and no new one is created, so a repeated enable changes
                // nothing. If the trigger is on but no document exists, the code goes on to create
                // one.
                if (enabled)
                {
                    var existingDoc = await _repo.IsAlmacenCongeladoAsync(sucursalId);
                    if (existingDoc > 0)
                    {
                        return new TriggerStatusResult(true, existingDoc, installed);
                    }
                }

                // Sin el trigger instalado en esta empresa no se puede activar el bloqueo;
                // se avisa con un mensaje claro en lugar de crear un documento.
                if (!installed)
                {
                    throw new InvalidOperationException(
                        "El trigger de bloqueo no está instalado en esta empresa. " +
                        "Usa 'Instalar trigger' para crearlo.");
                }

                // The trigger goes on before the document is opened.
                await _repo.ToggleTriggerAsync(true);

                try
                {
                    documentId = await _repo.IniciarInventarioFisicoAsync(sucursalId, usuario, true);
                }
                catch
                {
                    // If opening the document fails, the code tries to switch the trigger back
                    // off. A failure in that attempt is ignored so that the original exception is
                    // the one rethrown.
                    try { await _repo.ToggleTriggerAsync(false); } catch { }
                    throw;
                }
            }
            else // disable
            {
                // The trigger is switched off first, then the branch's inventory document is
                // closed.
                await _repo.ToggleTriggerAsync(false);

                await _repo.CerrarInventarioFisicoAsync(sucursalId, usuario);
            }

            // Both paths reach this line only with the trigger installed; a disable reports
            // document id 0.
            return new TriggerStatusResult(action == "enable", documentId, true);
        }

        public async Task<ResultadoInventarioFisico> AplicarInventarioAsync(int sucursalId, string usuario)
        {
            return await _repo.AplicarInventarioFisicoAsync(sucursalId, usuario);
        }

        public async Task<bool> InyectarConteoAsync(int documentId, List<ConteoItemDto> items)
        {
            return await _repo.InyectarConteoInventarioAsync(documentId, items);
        }
        
        public async Task<bool> IsAlmacenCongeladoAsync(int sucursalId)
        {
            var status = await _repo.IsAlmacenCongeladoAsync(sucursalId);
            // Any positive document id means the branch's warehouse is frozen.
            return status > 0;
        }
    }

    /// <summary>
    /// A plain holder of trial sign-up data; every property starts as an empty string, so none is
    /// null after construction.
    /// </summary>
    public class TrialRegistration
    {
        public string Name { get; set; } = string.Empty;
        public string Email { get; set; } = string.Empty;
        public string Company { get; set; } = string.Empty;
        public string Phone { get; set; } = string.Empty;
        public string Rfc { get; set; } = string.Empty;
    }
}
