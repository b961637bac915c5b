/*
 * Drives a physical count by delegating every data step to the single injected repository and
 * adding only the ordering around a warehouse freeze. The freeze is a database trigger that the
 * repository toggles, and a per-branch count of frozen rows tells callers whether a freeze is in
 * effect. The trigger is enabled before a count starts, and it is disabled only after a count is
 * closed or its adjustment is applied.
 */
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceSuite.Shared;
using SynoBex.Modulos.Inventarios.Datos;
using SynoBex.Modulos.Inventarios.Servicios;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios
{
    /// <summary>
    /// Orquesta el flujo de Inventario Físico sobre el repositorio SQL.
    /// </summary>
    public class InventoryService : IInventoryService
    {
        private readonly IInventoryRepository _repo;

        public InventoryService(IInventoryRepository repo)
        {
            _repo = repo;
        }

        /// <summary>
        /// Reports frozen only when the trigger is enabled and the branch has at least one frozen
        /// row; with trigger enabled and 3 frozen rows the result is (true, 3, true, null), and a
        /// failed connection check returns (false, 0, false, message).
        /// </summary>
        public async Task<TriggerStatusResult> GetTriggerStatusAsync(int sucursalId)
        {
            var (ok, enabled) = await _repo.IsTriggerInstalledAndEnabledAsync();

            if (!ok)
                return new TriggerStatusResult(false, 0, false, "Cannot connect to local database.");

            int affected = 0;
            if (enabled)
                affected = await _repo.IsAlmacenCongeladoAsync(sucursalId);

            return new TriggerStatusResult(enabled && affected > 0, affected, true, null);
        }

        public async Task InstalarTriggersAsync(string usuario)
        {
            // El repositorio ya envuelve la operación en el lock (FORCE si el caller ya lo posee).
            await _repo.InstalarTriggersAsync();
        }

        public async Task<(TriggerStatusResult triggerStatus, ResultadoCancelarToma? resultado)> ToggleInventoryLockAsync(
            string action, int sucursalId, string usuario, string? motivo = null)
        {
            // Matching is exact and case-sensitive, so "Enable" is rejected.
            if (action != "enable" && action != "disable")
                throw new ArgumentException("Invalid action. Use 'enable' or 'disable'.");

            int affected = 0;
            ResultadoCancelarToma? cancelacion = null;

            if (action == "enable")
            {
                var (ok, enabled) = await _repo.IsTriggerInstalledAndEnabledAsync();

                if (enabled)
                {
                    // If the branch is already frozen, the method returns before touching the
                    // trigger or starting a second count, with no cancellation result.
                    int congelados = await _repo.IsAlmacenCongeladoAsync(sucursalId);
                    if (congelados > 0)
                        return (new TriggerStatusResult(true, congelados, ok, null), null);
                }

                // The connection failure is raised only after the already-frozen check, so an
                // enabled trigger with frozen rows still returns early even when ok is false.
                if (!ok)
                    throw new InventarioNegocioException("Cannot connect to local database.", true, null, null);

                // Trigger enable: congela el almacén antes de iniciar el inventario.
                await _repo.ToggleTriggerAsync(true);
                try
                {
                    affected = await _repo.IniciarInventarioFisicoAsync(sucursalId, usuario, true);
                }
                catch (Exception)
                {
                    // Si el inicio falla se deshace el congelamiento y se re-lanza el error original.
                    try
                    {
                        await _repo.ToggleTriggerAsync(false);
                    }
                    catch
                    {
                    }
                    throw;
                }
            }
            else
            {
                // Toggle disabled: cerrar inventario; si no se envía motivo se pasa cadena vacía.
                cancelacion = await _repo.CerrarInventarioFisicoAsync(sucursalId, usuario, motivo ?? "");
                // Trigger disable DESPUÉS del cierre.
                await _repo.ToggleTriggerAsync(false);
            }

            // On the disable path affected stays 0, so the result reports (false, 0, true, null)
            // beside the close result.
            return (new TriggerStatusResult(action == "enable", affected, true, null), cancelacion);
        }

        public async Task<ResultadoAplicarInventario> AplicarInventarioAsync(
            AplicarInventarioParams p,
            Func<AjusteBridgeRequest, Task<AjusteBridgeResult>> enviarAjuste)
        {
            // The adjustment callback is passed through untouched; the repository decides when and
            // how it is invoked.
            var resultado = await _repo.AplicarInventarioFisicoAsync(p, enviarAjuste);

            // Descongelar DESPUÉS de aplicar; un fallo del toggle nunca afecta el resultado devuelto.
            try
            {
                await _repo.ToggleTriggerAsync(false);
            }
            catch (Exception ex)
            {
                // Only the exception type name is logged, and the applied result is still
                // returned.
                Console.WriteLine($"InventoryService: ToggleTriggerAsync (en frío) tras ajuste falló: {ex.GetType().Name}");
            }

            return resultado;
        }

        public async Task<ResultadoInyeccionConteo> InyectarConteoAsync(
            int documentId, List<ConteoItemDto> items, string usuario,
            string? idempotencyKey, string modo)
        {
            // Pure pass-through; the idempotency key and mode are interpreted by the repository.
            return await _repo.InyectarConteoInventarioAsync(documentId, items, usuario, idempotencyKey, modo);
        }

        public async Task<bool> IsAlmacenCongeladoAsync(int sucursalId)
        {
            // Unlike GetTriggerStatusAsync, this checks frozen rows without checking whether the
            // trigger is installed or enabled.
            int count = await _repo.IsAlmacenCongeladoAsync(sucursalId);
            return count > 0;
        }
    }
}
