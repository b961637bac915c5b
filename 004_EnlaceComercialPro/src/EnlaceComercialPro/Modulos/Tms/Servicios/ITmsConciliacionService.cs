using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>
/// Conciliación CCP↔gasto de combustible. Ancla cada gasto de combustible del viaje a un
/// CCP del documento vinculado y calcula la merma declarada vs documentada.
/// </summary>
public interface ITmsConciliacionService
{
    /// <summary>
    /// Concilia un viaje: cada gasto de combustible del viaje contra los CCP del documento
    /// vinculado. <paramref name="confirmar"/> = UUIDs de CCP para aceptar una vinculación fuera
    /// de ventana.
    /// </summary>
    Task<TmsConciliacionResultado> ConciliarViajeAsync(int viajeId, IReadOnlyCollection<string>? confirmar = null);

    /// <summary>Rompe el ancla de un gasto: borra su fila de conciliación.</summary>
    Task<bool> DesconciliarGastoAsync(int gastoId);

    /// <summary>
    /// Captura manual de un UUID de CCP sobre un gasto ya existente y lo concilia.
    /// </summary>
    Task<bool> ConciliarGastoPorUuidAsync(int gastoId, string uuid, decimal importeEsperado = 0m);
}
