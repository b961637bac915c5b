/*
 * Plain data shapes shared across the program: request records for template, token, list-action
 * and invoice-verification calls, dashboard aggregates with their nested item lists, client
 * dashboard data, notices, bank-statement rows mapped to spreadsheet columns, and text fields
 * pulled from a document. No type holds logic; values are filled elsewhere and only carried here.
 * The records get value equality, while the classes compare by reference.
 */
using System;
using System.Collections.Generic;

namespace EnlaceComercialPro.Models;

/// <summary>
/// Both strings start empty, so an instance built without them holds "" rather than null. Two
/// requests with the same name and content compare equal.
/// </summary>
public record GuardarPlantillaReq
{
    public string Nombre { get; set; } = "";
    public string Contenido { get; set; } = "";
}

/// <summary>
/// Both names default to empty, so an unset source or destination reads as "" and never as null.
/// </summary>
public record ClonarPlantillaReq
{
    public string Origen { get; set; } = "";
    public string Destino { get; set; } = "";
}

/// <summary>
/// Unlike the other request records, both members are nullable and start null, so callers must tell
/// "not sent" apart from an empty value.
/// </summary>
public record CloudflareTokenRequest
{
    public string? Token { get; set; }
    public string? Url { get; set; }
}

/// <summary>
/// ClienteId defaults to 0 and Accion to "", so an unfilled request carries those values rather
/// than failing on construction.
/// </summary>
public record AccionListaReq
{
    public int ClienteId { get; set; }
    public string Accion { get; set; } = "";
}

/// <summary>
/// Every amount starts at 0 and every list starts empty. A dashboard that fills only some figures
/// therefore leaves the rest at zero, never null.
/// </summary>
public class DashboardMetrics
{
    public decimal VentasMes { get; set; }
    public decimal VentasNetasMes { get; set; }
    public decimal CobranzaMes { get; set; }
    public decimal CanceladasMes { get; set; }
    public decimal VentasCanceladasMesSiguiente { get; set; }
    public decimal CanceladasAño { get; set; }
    public decimal NotasCreditoMes { get; set; }
    public decimal NotasCreditoAño { get; set; }
    public decimal VentasNetasAño { get; set; }
    public decimal MetaVentasMes { get; set; }
    /// <summary>
    /// Each goal amount is paired with a flag kept next to it, so the goal can be marked as set by
    /// hand separately from its value.
    /// </summary>
    public bool MetaVentasManual { get; set; }
    public decimal MetaCobranzaMes { get; set; }
    public bool MetaCobranzaManual { get; set; }
    public decimal SaldoVencidoCR { get; set; }
    public decimal SaldoVencidoFacturas { get; set; }
    public decimal SaldoVigenteCR { get; set; }
    public decimal SaldoTotalCR { get; set; }
    
    public decimal VentasAño { get; set; }
    public decimal CobranzaAño { get; set; }
    public decimal GastosMes { get; set; }
    public decimal GastosAño { get; set; }
    public decimal ComprasMes { get; set; }
    public decimal ComprasAño { get; set; }
    public decimal PagosMes { get; set; }
    public decimal PagosAño { get; set; }
    
    // Métricas de Ingresos/Pagos por XML
    public decimal XmlIngresosMes { get; set; }
    public decimal XmlIngresosAño { get; set; }
    public decimal XmlPagosMes { get; set; }
    public decimal XmlPagosAño { get; set; }

    // Comparativo Año Anterior
    public decimal VentasMesAnteriorAnio { get; set; }
    public decimal CobranzaMesAnteriorAnio { get; set; }
    public decimal GastosMesAnteriorAnio { get; set; }
    public decimal ComprasMesAnteriorAnio { get; set; }
    public decimal SaldoTotalCRAnioAnterior { get; set; }
    /// <summary>
    /// Flag carried with the prior-year figures above; it is stored here and not computed.
    /// </summary>
    public bool EsComparativoMTD { get; set; }
    
    /// <summary>
    /// Lists are created at construction, so readers can enumerate them without null checks unless
    /// someone assigns null.
    /// </summary>
    public List<MonthlyAccumulation> AcumuladoMensual { get; set; } = new();
    public List<TopClienteItem> TopClientes { get; set; } = new();
    public List<TopClienteItem> TopClientesCR { get; set; } = new();
    public List<TopClienteUnified> TopClientesUnified { get; set; } = new();

    
    // Tendencia
    public double TendenciaVentas { get; set; }
    public double TendenciaCobranza { get; set; }
}

public class TopClienteItem
{
    public int BusinessEntityID { get; set; }
    public string? Nombre { get; set; }
    public decimal Monto { get; set; }
    /// <summary>
    /// The share is a double and the amount a decimal, so mixing them in arithmetic needs an
    /// explicit conversion.
    /// </summary>
    public double PorcentajeRelativo { get; set; }
}

/// <summary>
/// Holds two amounts and two shares for one entity in a single row, unlike TopClienteItem, which
/// holds one of each.
/// </summary>
public class TopClienteUnified
{
    public int BusinessEntityID { get; set; }
    public string? Nombre { get; set; }
    public decimal MontoFactura { get; set; }
    public decimal MontoCR { get; set; }
    public double PorcentajeFactura { get; set; }
    public double PorcentajeCR { get; set; }
}

public class MonthlyAccumulation
{
    /// <summary>
    /// Plain int month number. The class does not check that it falls in any range, and NombreMes
    /// is stored separately rather than derived from it.
    /// </summary>
    public int Mes { get; set; }
    public string NombreMes { get; set; } = string.Empty;
    public decimal Ventas { get; set; }
    public decimal VentasCorte { get; set; }
    public decimal Cobranza { get; set; }
    public decimal CobranzaCorte { get; set; }
    public decimal Gastos { get; set; }
    public decimal Compras { get; set; }
}

public class TopPlantaItem
{
    public string? Planta { get; set; }
    public decimal Monto { get; set; }
}

public class ChartDataPoint
{
    public string? Etiqueta { get; set; }
    public decimal Ingresos { get; set; }
    public decimal Egresos { get; set; }
}

public class MovimientoReciente
{
    public string? Folio { get; set; }
    public string? FolioREP { get; set; }
    public string? Cliente { get; set; }
    public decimal Monto { get; set; }
    public DateTime Fecha { get; set; }
    public string? Estado { get; set; }
    public string? Tipo { get; set; }
    public decimal MontoTotal { get; set; }
    public string? UUID { get; set; }
    public bool EsCancelada { get; set; }
    /// <summary>
    /// These links and dates are nullable, so a movement may lack a receipt, operation, due date or
    /// credit days.
    /// </summary>
    public int? IdContraRecibo { get; set; }
    public int? FinancialOperationID { get; set; }
    public DateTime? FechaVencimiento { get; set; }
    public int? DiasCredito { get; set; }
    public string? Planta { get; set; }
    public DateTime? FechaFactura { get; set; }
    public DateTime? ContraReciboFecha { get; set; }
}

public class DashboardClienteMetrics
{
    public decimal FacturadoMes { get; set; }
    public decimal SaldoPendiente { get; set; }
    public int ContraRecibosPendientes { get; set; }
    public decimal TotalVencido { get; set; }
    /// <summary>
    /// Both lists are created empty at construction.
    /// </summary>
    public List<MovimientoReciente> MovimientosRecientes { get; set; } = new List<MovimientoReciente>();
    public List<Aviso> Avisos { get; set; } = new List<Aviso>();
}

public class Aviso
{
    public int Id { get; set; }
    public string Titulo { get; set; } = string.Empty;
    public string Contenido { get; set; } = string.Empty;
    public DateTime FechaPublicacion { get; set; }
    public bool Activo { get; set; }
    public int Prioridad { get; set; }
}


/// <summary>
/// Bank-statement row used with MiniExcel. The ExcelColumnName attributes tie properties to header
/// text that differs from the property name, such as Concepto to "Movimiento" and Cargos to
/// "Cargo". Properties without the attribute keep their own names as headers.
/// </summary>
public class EstadoCuentaFila
{
    public int Id { get; set; }
    public string UsuarioCarga { get; set; } = string.Empty;
    public DateTime FechaCarga { get; set; }
    public DateTime Fecha { get; set; }
    public string Referencia { get; set; } = string.Empty;
    [MiniExcelLibs.Attributes.ExcelColumnName("Ref. Externa")]
    public string RefExterna { get; set; } = string.Empty;
    [MiniExcelLibs.Attributes.ExcelColumnName("Referencia Leyenda")]
    public string ReferenciaLeyenda { get; set; } = string.Empty;
    [MiniExcelLibs.Attributes.ExcelColumnName("Ref. Numerica")]
    public string RefNumerica { get; set; } = string.Empty;
    [MiniExcelLibs.Attributes.ExcelColumnName("Movimiento")]
    public string Concepto { get; set; } = string.Empty;
    [MiniExcelLibs.Attributes.ExcelColumnName("Cargo")]
    public decimal? Cargos { get; set; }
    [MiniExcelLibs.Attributes.ExcelColumnName("Abono")]
    public decimal? Abonos { get; set; }
    public decimal? Saldo { get; set; }
    public string Ordenante { get; set; } = string.Empty;
    [MiniExcelLibs.Attributes.ExcelColumnName("Clave de Rastreo")]
    public string ClaveRastreo { get; set; } = string.Empty;
}

public record FacturaVerificacionRequest
{
    /// <summary>
    /// The document id is a long, while the other ids in this file are int.
    /// </summary>
    public long IdDocumento { get; set; }
    public string Folio { get; set; } = "";
    public string? Notas { get; set; }
}

public record FacturaMini
{
    /// <summary>
    /// Member names are lowercase, unlike the PascalCase names used elsewhere here.
    /// </summary>
    public string? folio { get; set; }
    public decimal total { get; set; }
}

/// <summary>
/// Every field is an optional string, and FechaPago is kept as text, so no date parsing or
/// validation happens in this type.
/// </summary>
public record ExtractedData
{
    public string? Rfc { get; set; }
    public string? Rastreo { get; set; }
    public string? Cuenta { get; set; }
    public string? Concepto { get; set; }
    public string? FechaPago { get; set; }
}
