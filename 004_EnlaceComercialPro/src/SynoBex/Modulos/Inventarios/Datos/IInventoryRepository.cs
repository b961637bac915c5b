/*
 * Inventory repository contract, grouped into queries, physical count sessions, applying counts
 * and history. A count session is opened per branch, with strict blocking fixed at creation.
 * Counted items are fed in through InyectarConteoInventarioAsync, and the pending differences can
 * be previewed with PreviewAjusteAsync. AplicarInventarioFisicoAsync then applies the count and
 * hands each adjustment to a delegate the caller supplies, while CerrarInventarioFisicoAsync
 * closes the session with a reason instead.
 */
using SynoBex.Modulos.Inventarios.Modelos;
using SynoBex.Modulos.Inventarios.Servicios;
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;

namespace SynoBex.Modulos.Inventarios.Datos;

/// <summary>Repositorio de inventario. TODO el SQL de inventario vive aquí (un solo lugar).</summary>
public interface IInventoryRepository
{
    // ---------- Consultas ----------
    Task<IEnumerable<InventarioGlobalItem>> GetInventarioGlobalAsync(IReadOnlyCollection<int>? depots = null);

    /// <summary>Variante paginada a nivel SQL de GetInventarioGlobalAsync: devuelve la página
    /// pedida y el total de filas del filtro.</summary>
    Task<(List<InventarioGlobalItem> Items, int Total)> GetInventarioGlobalPaginadoAsync(
        IReadOnlyCollection<int>? depots, int page, int size, string? search);
    Task<IEnumerable<MovimientoAlmacenRow>> GetMovimientosAlmacenAsync(IReadOnlyCollection<int>? depots = null);
    /// <summary>
    /// Returns an int, while IInventoryService.IsAlmacenCongeladoAsync returns a bool for the same
    /// branch id.
    /// </summary>
    Task<int> IsAlmacenCongeladoAsync(int sucursalId);
    Task<bool> IsTriggerEnabledAsync();

    /// <summary>En una sola consulta: si el trigger de inventario está instalado y si está
    /// habilitado.</summary>
    Task<(bool Instalado, bool Habilitado)> IsTriggerInstalledAndEnabledAsync();
    /// <summary>
    /// Enables or disables the inventory trigger, and IsTriggerInstalledAndEnabledAsync reads back
    /// both states.
    /// </summary>
    Task ToggleTriggerAsync(bool enable);
    Task InstalarTriggersAsync();

    // ---------- Toma de inventario / guardas ----------
    /// <summary>Devuelve el id de la toma de inventario abierta, o 0 si ya hay una.</summary>
    /// <param name="bloqueoEstricto">Se fija al crear la toma (toggle "Compra protegida").</param>
    Task<int> IniciarInventarioFisicoAsync(int sucursalId, string usuario, bool bloqueoEstricto = false);
    /// <summary>
    /// Closing takes a reason and returns the same ResultadoCancelarToma type that the service lock
    /// toggle returns on release.
    /// </summary>
    Task<ResultadoCancelarToma> CerrarInventarioFisicoAsync(int sucursalId, string usuario, string motivo);
    /// <summary>
    /// The idempotency key lets a repeated submission of the same items be recognised, and modo is
    /// passed as free text.
    /// </summary>
    Task<ResultadoInyeccionConteo> InyectarConteoInventarioAsync(int documentId, List<ConteoItemDto> items, string usuario, string idempotencyKey, string modo);

    /// <summary>Lectura de los movimientos del conteo activo por producto (con depósito).</summary>
    Task<IEnumerable<ConteoActivoRow>> GetInventarioActualAsync(int sucursalId);

    // ---------- Aplicar inventario ----------
    /// <summary>Aplica la toma física: calcula los ajustes y los envía mediante
    /// <paramref name="enviarAjuste"/>.</summary>
    Task<ResultadoAplicarInventario> AplicarInventarioFisicoAsync(
        AplicarInventarioParams p, Func<AjusteBridgeRequest, Task<AjusteBridgeResult>> enviarAjuste);

    /// <summary>Lectura sola de la lista de productos que el Aplicar tocaría (diferencias reales),
    /// sin tocar nada.</summary>
    Task<PreviewAjusteInventario> PreviewAjusteAsync(int documentId);

    // ---------- Historial ----------
    /// <summary>Lista de documentos de inventario (toma de inventario).</summary>
    Task<IEnumerable<HistorialInventarioRow>> GetHistorialInventarioAsync(IReadOnlyCollection<int>? depots = null);
    /// <summary>
    /// Reads the lines of one inventory document, using a document id taken from the history list.
    /// </summary>
    Task<IEnumerable<DetalleDocumentoRow>> GetDetalleDocumentoAsync(int documentId);
    Task<int?> GetDepotDeDocumentoInventarioAsync(string connectionString, int documentId);
}
