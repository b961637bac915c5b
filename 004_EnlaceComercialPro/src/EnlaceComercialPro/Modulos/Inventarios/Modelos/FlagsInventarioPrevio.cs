/*
 * Holds a product's lot, serial-number and import flags as read before saving; each flag defaults
 * to false when not set.
 */
namespace EnlaceComercialPro.Modulos.Inventarios.Modelos;

/// <summary>
/// Fila previa de flags de inventario de un producto: uso de lote, número de
/// serie e importación.
/// </summary>
public sealed class FlagsInventarioPrevio
{
    public string? ProductKey { get; set; }
    public bool UseLot { get; set; }
    public bool UseSerialNumber { get; set; }
    public bool UseProductImport { get; set; }
}
