/*
 * Holds a product's base tax settings in two shapes: a record whose fields can never be null, and
 * a mutable row in which every field is nullable, so a missing value can be told apart from a
 * zero.
 */
namespace EnlaceComercialPro.Modulos.Inventarios.Modelos;

/// <summary>
/// Registro inmutable con los valores del impuesto base de un producto:
/// tipo y fracción de impuesto, impuesto y cuota personalizados, retención,
/// objeto de impuesto y cuota.
/// </summary>
public sealed record ImpuestosBaseValores(
    long TaxTypeID,
    decimal TaxFraccion,
    decimal CustomTaxPerc,
    decimal CustomFee,
    long RetentionTypeID,
    decimal RetentionFraccion,
    string ObjetoImpuesto,
    decimal Cuota,
    bool CuotaIVAsIEPS);

/// <summary>
/// Fila previa del impuesto base con los valores nullable en bruto, antes de
/// materializar el record <see cref="ImpuestosBaseValores"/>.
/// </summary>
public sealed class ImpuestoBasePrevio
{
    public long? TaxTypeID { get; set; }
    /// <summary>
    /// These fields are nullable doubles while the record uses decimals, so building the record
    /// from this row needs a value chosen for each null and an explicit conversion to decimal.
    /// </summary>
    public double? TaxPerc { get; set; }
    public double? CustomTaxPerc { get; set; }
    public double? CustomFee { get; set; }
    public long? RetentionTypeID { get; set; }
    public double? RetentionPerc { get; set; }
    public string? ObjetoImpuesto { get; set; }
    public double? Cuota { get; set; }
    public bool? CuotaIVAsIEPS { get; set; }
}
