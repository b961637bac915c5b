using System;

namespace QuareNo.Motor.Fiscal;

/// <summary>
/// Incidencia de una hora extraordinaria / jornada especial.
/// </summary>
public readonly record struct IncidenciaHoraExtra(DateTime Fecha, string Tipo, decimal ValorHmm);
