/*
 * Compile-only stand-in for the two statements of MotorPrenomina that are not in the source: the
 * read of the period's employees (IdEmpleado, Clave, Nombre, FechaAlta, FechaBaja, SalarioDiario,
 * Sbc) and the write of the salaries a calculation used. Their contents are not in the source:
 * every member answers "", so the prenómina calculation does not run against a database here.
 */
namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

internal static class MotorPrenominaSql
{
    internal static string EmpleadosPeriodo => "";
    internal static string GuardarSalarios => "";
}
