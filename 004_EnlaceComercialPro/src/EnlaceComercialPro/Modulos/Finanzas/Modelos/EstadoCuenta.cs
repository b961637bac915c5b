/*
 * Defines the data behind a customer account statement and the row shape used to import a bank
 * statement spreadsheet. EstadoCuentaDocumento brings the customer, invoices, counter-receipts,
 * issuing company and period together in one init-only object. EstadoCuentaFila is the mutable row
 * that MiniExcel fills, and its attributes map sheet headers to properties.
 */
using EnlaceComercialPro.Models;
using MiniExcelLibs.Attributes;
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Finanzas.Modelos;

public sealed class EstadoCuentaDocumento
{
    public required object Cliente {get; init;}
    
    public required IEnumerable<object> Facturas { get; init; }
    /// <summary>
    /// This is not required and has no initializer, so it stays null when the object initializer
    /// leaves it out.
    /// </summary>
    public IEnumerable<object> ContraRecibos { get; init; }
    public required EmpresaEmisoraDto MiEmpresa { get; init; }
    public required EstadoCuentaPeriodo Periodo { get; init; }
    public int DiasCredito { get; init;}
    /// <summary>
    /// Defaults to false unless it is set when the document is created.
    /// </summary>
    public bool Detallado { get; init; } = false;
}
public class EstadoCuentaFila
{
    public int Id { get; set; }
    public DateTime FechaCarga { get; set; }
    public string UsuarioCarga { get; set; } = string.Empty;
    public DateTime Fecha { get; set; }
    public string Referencia { get; set; } = string.Empty;

    /// <summary>
    /// A column binds only when its sheet header matches this attribute text. Properties without
    /// the attribute bind by their own name.
    /// </summary>
    [ExcelColumnName("Ref. Externa")]
    public string RefExterna { get; set; } = string.Empty;

    [ExcelColumnName("Referencia Leyenda")]
    public string ReferenciaLeyenda { get; set; } = string.Empty;

    [ExcelColumnName("Ref. Numerica")]
    public string RefNumerica { get; set; } = string.Empty;

    [ExcelColumnName("Movimiento")]
    public string Concepto { get; set; } = string.Empty;

    /// <summary>
    /// Nullable, so an empty Cargo or Abono cell reads as null instead of zero.
    /// </summary>
    [ExcelColumnName("Cargo")]
    public decimal? Cargos { get; set; }

    [ExcelColumnName("Abono")]
    public decimal? Abonos  { get; set; }
    public decimal? Saldo  { get; set; }

    public string Ordenante { get; set; } = string.Empty;

    [ExcelColumnName("Clave de Rastreo")]
    public string ClaveRastreo { get; set; } = string.Empty;

}

/// <summary>
/// Información de los periodos para los estados de cuenta/movimientos bancarios
/// </summary>
/// <param name="Inicio">Fecha inicio del periodo</param>
/// <param name="Fin">Fecha fin del periodo</param>
/// <param name="FinExclusivo">Fecha fin del periodo, pero un día después. En consultas SQL es la que conviene usar para el filtrado</param>
/// <param name="ConInicio">
/// True si el estado de cuenta debe incluir movimientos previos al periodo
/// </param>
public sealed record EstadoCuentaPeriodo(
    DateTime Inicio,
    DateTime Fin,
    DateTime FinExclusivo,
    bool ConInicio);
