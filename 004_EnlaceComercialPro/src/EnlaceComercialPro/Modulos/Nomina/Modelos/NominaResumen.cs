/*
 * Two positional records with value equality carry payroll data.
 */
namespace EnlaceComercialPro.Modulos.Nomina.Modelos;

/// <summary>
/// Wages are non-null decimals, while dates stay as nullable, unparsed strings.
/// </summary>
public record NominaEmpleadoDetalle(
  string Codigo,
  string Nombre,
  string? Rfc,
  string? Curp,
  string? Nss,
  string Estado,
  string? BaseCotizacion,
  decimal SueldoDiario,
  decimal SueldoIntegrado,
  decimal SueldoVariable,
  string? FechaAlta,
  string? FechaReingreso,
  string? Departamento,
  string? Puesto,
  string? TipoPeriodo,
  string? Correo,
  string? Clabe,
  string? RegimenSat);

/// <summary>
/// Tipo is numeric beside the optional TipoNombre, and the dates are unparsed strings.
/// </summary>
public record NominaPeriodo(
int Ejercicio,
int Numero,
int Tipo,
string? TipoNombre,
string? Inicio,
string? Fin);
