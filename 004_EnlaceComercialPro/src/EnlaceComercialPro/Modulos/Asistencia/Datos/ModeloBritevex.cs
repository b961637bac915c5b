/*
 * Compile-only stand-in for the table-name holder of the payroll system's tables (ModeloBritevex, read
 * by NominaLecturaDatos). The table names are not in the source: every name answers "", and T passes a
 * name through unchanged, so the payroll reads of NominaLecturaDatos do not run here.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

internal static class ModeloBritevex
{
    internal static string T(string tabla) => tabla;
    internal const string cpqAsistenciadiaria = "";
    internal const string cpqConceptos = "";
    internal const string cpqConfiguracionaltas = "";
    internal const string cpqConfiguracionjornadastrabajo = "";
    internal const string cpqConfiguraciontrabajodetalle = "";
    internal const string cpqEmpleados = "";
    internal const string cpqIncidencias = "";
    internal const string cpqPeriodosEstatus = "";
    internal const string cpqPeriodosFechaEntrega = "";
    internal const string cpqPeriodosmov = "";
    internal const string cpqTiposperiodo = "";
    internal const string cpqZonasEconomicas = "";
}
