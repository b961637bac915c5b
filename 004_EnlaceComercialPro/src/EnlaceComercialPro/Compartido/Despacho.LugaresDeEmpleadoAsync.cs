/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file: an
 * employee's site assignments (EmpleadoLugaresDatos). The selector is hidden; the one target its
 * call shows is called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Asistencia.Datos.EmpleadoLugaresDatos.Asignacion>> LugaresDeEmpleadoAsync(System.Data.IDbConnection a, int b, int c) => EnlaceComercialPro.Modulos.Asistencia.Datos.EmpleadoLugaresDatos.DeAsync(a, b);
}
