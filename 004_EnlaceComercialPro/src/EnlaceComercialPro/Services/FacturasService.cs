/*
 * Plain data-transfer classes with public get/set properties and no behavior of their own. They
 * carry monthly billing totals, top customers and products, CFDI document rows, receivable aging
 * buckets, headline KPIs, product and warehouse lookups, kardex movements and analysis with a
 * daily heatmap, and per-customer purchases of a product. Non-nullable strings start as empty
 * strings and the heatmap list starts empty, so a new instance holds no null there, while nullable
 * members may stay null.
 */
using System;
using System.Collections.Generic;

namespace EnlaceComercialPro.Services;

public class FacturadoMesDto
{
    /// <summary>
    /// Year and month are strings, so sorting or comparing them is textual: "2" sorts after "10"
    /// unless the values are zero-padded.
    /// </summary>
    public string PeriodYear { get; set; } = "";
    public string PeriodMonth { get; set; } = "";
    public decimal SubTotal { get; set; }
    public decimal Iva { get; set; }
    public decimal Total { get; set; }
}

public class TopClienteDto
{
    public string Cliente { get; set; } = "";
    public decimal Facturado { get; set; }
    public decimal Iva { get; set; }
    public int NumFacturas { get; set; }
    public decimal TicketPromedio { get; set; }
}

public class TopProductoDto
{
    public string ProductKey { get; set; } = "";
    public string Description { get; set; } = "";
    public decimal Cantidad { get; set; }
    public decimal Importe { get; set; }
}

public class CfdiLimboDto
{
    public long DocumentID { get; set; }
    public string? OfficialName { get; set; }
    public DateTime DateDocument { get; set; }
    public string? Title { get; set; }
    public string? CFDStatus { get; set; }
    /// <summary>
    /// Status text and status id are separate nullable members, so either may be missing without
    /// the other.
    /// </summary>
    public long? CFDStatusID { get; set; }
    public string? CFDIFolioFiscal { get; set; }
    public decimal Total { get; set; }
    public string? ModuleName { get; set; }
    public int DiasAntiguedad { get; set; }
}

public class AgingDto
{
    public string Cliente { get; set; } = "";
    public decimal Total { get; set; }
    public decimal Dias_0_30 { get; set; }
    public decimal Dias_31_60 { get; set; }
    public decimal Dias_61_90 { get; set; }
    public decimal Dias_Mas_90 { get; set; }
    public int NumFacturas { get; set; }
    public int MaxDias { get; set; }
}

public class KpisDto
{
    public decimal TotalFacturado { get; set; }
    public decimal IvaTotal { get; set; }
    public int NumFacturas { get; set; }
    public int NumClientes { get; set; }
    public decimal TicketPromedio { get; set; }
    public decimal SaldoPorCobrar { get; set; }
    public int NumCanceladas { get; set; }
}

public class ProductoLookupDto
{
    public long ProductID { get; set; }
    public string ProductKey { get; set; } = "";
    public string ProductName { get; set; } = "";
}

public class AlmacenLookupDto
{
    public long DepotID { get; set; }
    public string DepotName { get; set; } = "";
}

public class KardexMovimientoDto
{
    public DateTime DateTransaction { get; set; }
    public string? ModuleName { get; set; }
    public string? Folio { get; set; }
    public string TipoMovimiento { get; set; } = "";
    public string? DepotName { get; set; }
    public long DocumentID { get; set; }
    /// <summary>
    /// Quantity and QuantityDoc are double while Saldo is decimal, so combining them needs an
    /// explicit conversion and may carry binary rounding.
    /// </summary>
    public double Quantity { get; set; }
    public string? Unit { get; set; }
    public string? BaseUnit { get; set; }
    public double QuantityDoc { get; set; }
    public decimal Saldo { get; set; }
}

public class KardexAnalisisDto
{
    public long ProductoId { get; set; }
    public decimal SaldoActual { get; set; }
    public decimal Entradas30d { get; set; }
    public decimal Salidas30d { get; set; }
    public decimal PromedioSalidasDia { get; set; }
    /// <summary>
    /// Both members are nullable, so consumers must handle null rather than expect zero days or a
    /// default date.
    /// </summary>
    public int? CoberturaDias { get; set; }
    public DateTime? FechaStockOut { get; set; }
    public decimal RotacionMensual { get; set; }
    /// <summary>
    /// Starts as an empty list, so days can be added without a null check unless a caller assigns
    /// null explicitly.
    /// </summary>
    public List<HeatmapDayDto> Heatmap { get; set; } = new List<HeatmapDayDto>();
}

public class HeatmapDayDto
{
    public DateTime Fecha { get; set; }
    public int Movimientos { get; set; }
    public decimal Entradas { get; set; }
    public decimal Salidas { get; set; }
}

public class TopClienteProductoDto
{
    public string Cliente { get; set; } = "";
    public decimal Cantidad { get; set; }
    public decimal Importe { get; set; }
    public int NumFacturas { get; set; }
    public decimal PrecioPromedio { get; set; }
    public DateTime UltimaCompra { get; set; }
}
