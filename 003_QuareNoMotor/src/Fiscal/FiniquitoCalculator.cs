/*
 * Declares two immutable records that carry the result of a severance settlement calculation.
 * FiniquitoResultado holds the totals, the tax split and the flags, plus two lists of
 * FiniquitoConcepto lines, one for earnings and one for deductions. Neither record computes or
 * checks anything, so each value is stored exactly as the caller supplies it. Record equality
 * compares the two lists by reference, not by their contents, and those lists can still be changed
 * after the result is built.
 */
using System.Collections.Generic;

namespace QuareNo.Motor.Fiscal;

/// <summary>
/// Resultado del cálculo de finiquito / liquidación.
/// </summary>
/// <param name="AntiguedadAnios">Antigüedad en años decimales</param>
/// <param name="AntiguedadDias">Antigüedad en días enteros</param>
/// <param name="AniosCompletos">Años completos de servicio</param>
/// <param name="Conceptos">Lista detallada de percepciones con desglose monetario</param>
/// <param name="Deducciones">Lista detallada de deducciones</param>
/// <param name="TotalPercepciones">Total bruto de todas las percepciones</param>
/// <param name="TotalExento">Porción exenta</param>
/// <param name="TotalGravable">Porción gravable</param>
/// <param name="Isr">ISR total calculado</param>
/// <param name="Imss">IMSS sobre finiquito</param>
/// <param name="TotalDeducciones">Total de deducciones</param>
/// <param name="Neto">Importe neto</param>
/// <param name="TasaEfectivaIsr">Tasa efectiva de ISR</param>
/// <param name="IsrOrdinario">Parte del ISR generado por la tarifa ordinaria</param>
/// <param name="IsrSeparacion">Parte del ISR generado por la tarifa de separación</param>
/// <param name="GravableSeparacion">Monto gravable sujeto a tarifa de separación</param>
/// <param name="GravableOrdinario">Monto gravable sujeto a tarifa ordinaria</param>
/// <param name="PrimaAntiguedadPagada">Indica si se pagó la prima de antigüedad</param>
/// <param name="PrimaAntiguedadLegalNoAplica">Indica si la prima de antigüedad legalmente no aplica</param>
public sealed record FiniquitoResultado(
    decimal AntiguedadAnios,
    int AntiguedadDias,
    int AniosCompletos,
    List<FiniquitoConcepto> Conceptos,
    List<FiniquitoConcepto> Deducciones,
    decimal TotalPercepciones,
    decimal TotalExento,
    decimal TotalGravable,
    decimal Isr,
    decimal Imss,
    decimal TotalDeducciones,
    decimal Neto,
    decimal TasaEfectivaIsr,
    decimal IsrOrdinario,
    decimal IsrSeparacion,
    decimal GravableSeparacion,
    decimal GravableOrdinario,
    bool PrimaAntiguedadPagada,
    bool PrimaAntiguedadLegalNoAplica
);

/// <summary>
/// One earnings or deduction line with its amount split into exempt and taxable parts. Value
/// equality covers all six fields, so two identical lines compare equal.
/// </summary>
public sealed record FiniquitoConcepto(
    string Clave,
    string Nombre,
    char Tipo,
    decimal Total,
    decimal Exento,
    decimal Gravable
);
