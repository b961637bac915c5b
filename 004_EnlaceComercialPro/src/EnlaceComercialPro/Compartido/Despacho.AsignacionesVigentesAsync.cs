/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file: the
 * site assignments in force on a day (Reenvios). The selector is hidden; the one target its call
 * shows is called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Asistencia.Datos.EmpleadoLugaresDatos.Asignacion>> AsignacionesVigentesAsync(System.Data.IDbConnection a, System.DateTime b, int c) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.AsignacionesVigentesAsync(a, b, c);
}
