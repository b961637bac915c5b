/*
 * Defines the driver's expense request, the outcome returned for it, and the settlement totals,
 * all immutable once built.
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

public sealed class MovilGastoPedido
{
    /// <summary>
    /// The required modifier makes any object initializer fail to compile without ViajeId; the
    /// other properties are optional and set only at initialization.
    /// </summary>
    public required int ViajeId { get; init; }
    public int? UnidadId { get; init; }
    public string Concepto { get; init; } = "";
    public decimal? Monto { get; init; }
    public string Descripcion { get; init; } = "";
    public string Clave { get; init; } = "";
    /// <summary>
    /// The photo is optional, and its type and name default to empty strings rather than null.
    /// </summary>
    public byte[]? Foto { get; init; }
    public string FotoTipo { get; init; } = "";
    public string FotoNombre { get; init; } = "";
}

public sealed class MovilGastoResultado
{
    public required EstadoGastoApp Estado { get; init; }
    public int Id { get; init; }
    public decimal Importe { get; init; }
    public bool Conciliado { get; init; }
    public string? Mensaje { get; init; }
}

/// <summary>
/// As a positional record, two totals with equal amounts compare equal.
/// </summary>
public sealed record TotalesLiquidacionApp(decimal PagoViajes, decimal Reembolsos, decimal SaldoAnterior, decimal Total, decimal PorAprobar);
