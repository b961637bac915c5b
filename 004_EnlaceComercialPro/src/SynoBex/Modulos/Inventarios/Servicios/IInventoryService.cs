/*
 * Inventory service contract over the repository. It reports trigger status per branch, toggles
 * the lock that opens or cancels a count session, installs triggers on behalf of a user, and
 * applies a count through an adjustment sender the caller supplies. It is also the single entry
 * point for injecting counts.
 */
using SynoBex.Modulos.Inventarios.Datos;
using SynoBex.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;

namespace SynoBex.Modulos.Inventarios.Servicios;

/// <summary>Servicio de inventario.</summary>
public interface IInventoryService
{
    /// <summary>
    /// Status is read for one branch, while the repository's trigger checks take no branch.
    /// </summary>
    Task<TriggerStatusResult> GetTriggerStatusAsync(int sucursalId);
    /// <summary>
    /// Toggle de captura validada. action=release ⇒ CANCELAR toma; action=lock ⇒ ABRIR toma.
    /// El 2º valor del retorno es el resultado de la cancelación (null si no se canceló nada).
    /// </summary>
    Task<(TriggerStatusResult triggerStatus, ResultadoCancelarToma? resultado)> ToggleInventoryLockAsync(
        string action, int sucursalId, string usuario, string? motivo = null);
    /// <summary>
    /// Unlike the repository's InstalarTriggersAsync, this takes the acting user.
    /// </summary>
    Task InstalarTriggersAsync(string usuario);
    /// <summary>
    /// Takes the same parameters as IInventoryRepository.AplicarInventarioFisicoAsync, and
    /// enviarAjuste carries out each adjustment request.
    /// </summary>
    Task<ResultadoAplicarInventario> AplicarInventarioAsync(
        AplicarInventarioParams p, Func<AjusteBridgeRequest, Task<AjusteBridgeResult>> enviarAjuste);

    /// <summary>POS/Compras/Tablet nunca tocan ECRMP_InventarioMovimiento directamente; pasan por aquí.</summary>
    Task<ResultadoInyeccionConteo> InyectarConteoAsync(
        int documentId, List<ConteoItemDto> items, string usuario,
        string idempotencyKey, string modo);

    /// <summary>True si la sucursal está marcada como congelada.</summary>
    Task<bool> IsAlmacenCongeladoAsync(int sucursalId);
}
