/*
 * Plain data carriers with no logic: one holds a product's stock analysis together with its
 * per-day activity list, the other holds one customer's purchase totals for a product; whatever
 * builds them sets every value.
 */
namespace EnlaceComercialPro.Modulos.Inventarios.Modelos;

/// <summary>
/// Análisis de un producto en el Kardex: saldo, movimientos de 30 días,
/// cobertura, rotación y heatmap diario.
/// </summary>
public class KardexAnalisisDto
{
    public long ProductoId { get; set; }
    public decimal SaldoActual { get; set; }
    public decimal Entradas30d { get; set; }
    public decimal Salidas30d { get; set; }
    public decimal PromedioSalidasDia { get; set; }
    /// <summary>
    /// Nullable, unlike the other figures, so an analysis can carry no coverage value or stock-out
    /// date at all.
    /// </summary>
    public int? CoberturaDias { get; set; }
    public DateTime? FechaStockOut { get; set; }
    public decimal RotacionMensual { get; set; }
    /// <summary>
    /// Starts as an empty list, so readers can enumerate it without a null check.
    /// </summary>
    public List<HeatmapDayDto> Heatmap { get; set; } = new();
}

public class HeatmapDayDto
{
    public DateTime Fecha { get; set; }
    public int Movimientos { get; set; }
    public decimal Entradas { get; set; }
    public decimal Salidas { get; set; }
}

/// <summary>
/// Cliente con sus compras de un producto: cantidad, importe, número de
/// facturas, precio promedio y última compra.
/// </summary>
public class TopClienteProductoDto
{
    public string Cliente { get; set; } = "";
    public decimal Cantidad { get; set; }
    public decimal Importe { get; set; }
    public int NumFacturas { get; set; }
    public decimal PrecioPromedio { get; set; }
    public DateTime UltimaCompra { get; set; }
}
