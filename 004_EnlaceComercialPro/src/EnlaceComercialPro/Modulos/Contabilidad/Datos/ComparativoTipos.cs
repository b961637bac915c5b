/*
 * Immutable result records and status enums with no logic; the records get value equality and
 * deconstruction from C# records.
 */
namespace EnlaceComercialPro.Modulos.Contabilidad.Datos;

public sealed record ComparativoInfo(bool VistaExiste, int PolizasContabilidad, int Diferencias, DateTime? UltimaEjecucion);

/// <summary>
/// Record equality compares the lists by reference, not by contents, and the dynamic Filas and
/// Resumen are checked only at run time.
/// </summary>
public sealed record ComparativoPagina(List<string> Columnas, List<dynamic> Filas, int Total, dynamic Resumen, string OrderCol, string OrderDir);

public sealed record ContabilidadPropia(string? Rfc, string? Razon, string? Guid);

public enum ComparativoEjecucionEstado { Ok, BaseNoAccesible, NoEsContabilidad }

public sealed record ComparativoEjecucion(ComparativoEjecucionEstado Estado, int PolizasContabilidad, int SoloComercial, int SoloContabilidad);

public enum PolizaDetalleEstado { Ok, SinVista, SinClave, NoEncontrada, NoMapeable }
