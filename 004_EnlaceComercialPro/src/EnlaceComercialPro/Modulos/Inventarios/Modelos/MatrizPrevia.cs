/*
 * Holds a product's matrix flag and its two criteria as read before saving; both criteria are
 * non-nullable longs that default to zero.
 */
namespace EnlaceComercialPro.Modulos.Inventarios.Modelos;

/// <summary>
/// Fila previa de matriz de un producto: indica si el producto es matriz y
/// sus dos criterios de matriz.
/// </summary>
public sealed class MatrizPrevia
{
    public string? ProductKey { get; set; }
    public bool ProductIsMatrix { get; set; }
    public long MatrixCriteria1 { get; set; }
    public long MatrixCriteria2 { get; set; }
}
