namespace EnlaceComercialPro.Models;

/// <summary>Fila de búsqueda de producto (para selector/datalist).</summary>
public record ProductoBusquedaRow(int Id, string CodigoBarras, string? Nombre, decimal Precio, string? Familia, string? ClaveUnidad);

/// <summary>Estado del trigger de bitácora.</summary>
public record TriggerStatusResult(bool Enabled, int DocumentId, bool Installed = true, string? Mensaje = null);
