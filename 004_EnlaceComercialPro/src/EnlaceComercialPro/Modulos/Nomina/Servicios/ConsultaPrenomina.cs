/*
 * Compile-only stand-in for the statements of the prenómina source data (MotorPrenomina.DatosFuente.cs):
 * employees' hire and leave dates, employees (EmpleadoId, Clave, NombreEmpleado, RegIMSS), a
 * period's absences, its incapacity notices and its working-day configuration (MotorPrenomina.CargaPeriodo.cs),
 * and a batch's salaries, absences and incidents (MotorPrenomina.IncidenciasLote.cs).
 * Their contents are not in the source: every member answers "", so these reads do not run against
 * a database here.
 */
namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

internal static class ConsultaPrenomina
{
    internal static string FechasEmpleado => "";
    internal static string Empleados => "";
    internal static string Ausencias => "";
    internal static string Incapacidades => "";
    internal static string DiasLaborables => "";
    internal static string SalariosLote => "";
    internal static string AusenciasRango => "";
    internal static string IncidenciasLote => "";
}
