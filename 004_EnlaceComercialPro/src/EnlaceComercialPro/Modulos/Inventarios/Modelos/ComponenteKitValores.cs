/*
 * Holds kit data: an immutable component line with product, quantity and unit price, plus mutable
 * rows for the parent product, a component's details and the result of saving a kit.
 */
using SynoBex.Modulos.Inventarios.Modelos;

namespace EnlaceComercialPro.Modulos.Inventarios.Modelos;

/// <summary>
/// Línea de componente de un kit: producto componente, cantidad y precio unitario.
/// </summary>
public sealed record ComponenteKitValores(
    long ComponentProductID,
    decimal Quantity,
    decimal UnitPrice);

/// <summary>
/// Fila auxiliar con la clave, el ProductTypeID y la fecha de baja del
/// producto padre del kit.
/// </summary>
public sealed class KitPadreRow
{
    public string? ProductKey { get; set; }
    public long? ProductTypeID { get; set; }
    /// <summary>
    /// Null when no deletion date was read for the parent.
    /// </summary>
    public DateTime? DeletedOn { get; set; }
}

/// <summary>
/// Fila de un componente de kit leída de la base: ProductID, ProductKey,
/// nombre y unidad.
/// </summary>
public sealed class ComponenteKitBd
{
    public long ProductID { get; set; }
    public string? ProductKey { get; set; }
    public string? ProductName { get; set; }
    public string? Unit { get; set; }
}

/// <summary>
/// Resultado del guardado de un kit, con las líneas anteriores y las nuevas.
/// </summary>
public sealed class KitGuardado
{
    public ResultadoKit Resultado { get; set; }
    public string? ProductKey { get; set; }
    /// <summary>
    /// Starts as an empty string rather than null, so it can be read without a null check.
    /// </summary>
    public string Antes { get; set; } = "";
    /// <summary>
    /// Starts as an empty list, and each entry pairs a code with its quantity.
    /// </summary>
    public List<(string Codigo, decimal Cantidad)> Nuevos { get; set; } = new();
}
