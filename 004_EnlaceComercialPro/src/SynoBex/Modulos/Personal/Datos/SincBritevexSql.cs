/*
 * Compile-only stand-in for the statements of the payroll sync's centre and shift assignment
 * (SincBritevexSql, read by SincBritevexDatos.Motor.cs). Their text is not in the source: every
 * member answers "", so a hire that would take a centre or a shift does not run here.
 */
namespace SynoBex.Modulos.Personal.Datos;

internal static class SincBritevexSql
{
    internal static string UsaCentros => "";
    internal static string Centros => "";
    internal static string RegistraHistorialCentro => "";
    internal static string AsignarCentro => "";
    internal static string UsaTurnos => "";
    internal static string Turno => "";
    internal static string PuedeAsignarTurno => "";
    internal static string AsignarTurno => "";
}
