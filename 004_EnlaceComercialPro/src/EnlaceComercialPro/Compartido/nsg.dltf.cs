/*
 * Piece of nsg written from its caller (AsistenciaUbicacionController), found in no nsg file: the
 * site assignments in force on a day (Reenvios). The selector is hidden; the one target its call
 * shows is called directly.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Asistencia.Datos.EmpleadoLugaresDatos.Asignacion>> dltf(System.Data.IDbConnection a, System.DateTime b, int c) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.AsignacionesVigentesAsync(a, b, c);
}
