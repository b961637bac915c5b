/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file:
 * removes a centre or place from an employee's sites (EmpleadoLugaresDatos). The selector is
 * hidden; the one target its call shows is called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<int> QuitarLugarEmpleadoAsync(System.Data.IDbConnection a, int b, int? c, int? d, int e) => EnlaceComercialPro.Modulos.Asistencia.Datos.EmpleadoLugaresDatos.QuitarDeAsync(a, b, c, d);
}
