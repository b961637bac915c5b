/*
 * Piece of nsg written from its caller (AsistenciaUbicacionController), found in no nsg file: an
 * employee's site assignments (EmpleadoLugaresDatos). The selector is hidden; the one target its
 * call shows is called directly.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Asistencia.Datos.EmpleadoLugaresDatos.Asignacion>> dllm(System.Data.IDbConnection a, int b, int c) => EnlaceComercialPro.Modulos.Asistencia.Datos.EmpleadoLugaresDatos.DeAsync(a, b);
}
