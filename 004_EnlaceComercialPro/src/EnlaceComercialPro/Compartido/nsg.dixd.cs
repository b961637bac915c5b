/*
 * Piece of nsg written from its caller (AsistenciaUbicacionController), found in no nsg file:
 * removes a centre or place from an employee's sites (EmpleadoLugaresDatos). The selector is
 * hidden; the one target its call shows is called directly.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<int> dixd(System.Data.IDbConnection a, int b, int? c, int? d, int e) => EnlaceComercialPro.Modulos.Asistencia.Datos.EmpleadoLugaresDatos.QuitarDeAsync(a, b, c, d);
}
