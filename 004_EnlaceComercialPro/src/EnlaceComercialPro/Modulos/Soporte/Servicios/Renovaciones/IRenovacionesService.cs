/*
 * Refreshes renewal states with cancellation support and returns an int; pending renewals come
 * back as untyped objects.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Renovaciones;

/// <summary>Seguimiento de renovaciones pendientes.</summary>
public interface IRenovacionesService
{
    Task<int> RefrescarEstadosAsync(CancellationToken ct = default);
    Task<IEnumerable<object>> GetPorRenovarAsync(string? soloDe = null);
}
