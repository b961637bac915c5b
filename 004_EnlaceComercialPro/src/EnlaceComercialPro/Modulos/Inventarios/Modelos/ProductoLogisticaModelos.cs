/*
 * Defines data shapes for a product's logistics and pricing. Immutable records hold complete
 * current values, such as logistics settings and one volume price tier. Mutable classes with
 * settable properties hold earlier values. ProductoLogisticaPrevio keeps only the product key,
 * stock limits, restock timing, weeks to deliver and weight, all nullable so an absent value stays
 * null rather than zero.
 */
using System.Runtime.CompilerServices;

namespace EnlaceComercialPro.Modulos.Inventarios.Modelos;

/// <summary>
/// Valores preestablecidos en la logística de un producto.
/// </summary>
public sealed record ProductoLogisticaValores(decimal ProductWeight,
    decimal ProductWidth,
    decimal ProductHeight,
    decimal ProductLength,
    decimal ProductVolume,
    long Packaging,
    long QtyPerBox,
    long BoxesPerPallet,
    bool UseShipping,
    decimal WeeksToDeliver,
    int ReorderEveryXDays,
    decimal QtyMinimum,
    decimal QtyMax,
    string MaterialPeligroso,
    string CveMaterialPeligroso,
    string Embalaje,
    string DescripEmbalaje
);

/// <summary>
/// Valores preestablecidos en la logística de un producto.
/// </summary>
public sealed class ProductoLogisticaPrevio
{
    /// <summary>
    /// Clave del producto.
    /// </summary>
    public string? ProductKey { get; set; }
    /// <summary>
    /// Cantidad mínima que se debe tener de existencia en inventario.
    /// </summary>
    public decimal? QtyMinimum { get; set; }
    /// <summary>
    /// Cantidad máxima que se debe tener de existencia en inventario.
    /// </summary>
    public decimal? QtyMax { get; set; }
    /// <summary>
    /// En cuantos días se debe de reordenar el producto.
    /// </summary>
    public int? ReorderEveryXDays { get; set; }
    /// <summary>
    /// Semanas en que el producto tarda en llegar.
    /// </summary>
    public decimal? WeeksToDeliver { get; set; }
    /// <summary>
    /// Peso del producto.
    /// </summary>
    public decimal? ProductWeight { get; set; }
}

/// <summary>
/// Valores de una escala de precios por volumen.
/// </summary>
public sealed record EscalaVolumenValores(long VolumeUntil, decimal Price, decimal CostPerc, decimal SalePricePercent);

/// <summary>
/// Escala de precios por volumen previa.
/// </summary>
public sealed class EscalaVolumenPrevia
{
    public double Vu { get; set; }

    /// <summary>
    /// Held as double, while EscalaVolumenValores stores Price as decimal, so comparing the two
    /// needs a conversion that can lose precision.
    /// </summary>
    public double Price { get; set; }
}

/// <summary>
/// Precio previo por tipo de cliente.
/// </summary>
public sealed class PrecioTipoClientePrevio
{
    /// <summary>
    /// Nullable, unlike the volume tier values, so a missing previous price reads as null instead
    /// of zero.
    /// </summary>
    public double? SalePrice { get; set; }

    public double? SalePriceCostPercent { get; set; }

    public double? SalePricePercent { get; set; }
}
