/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file: one
 * site assignment (Reenvios). The selector is hidden; the one target its call shows is called
 * directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Asistencia.Datos.EmpleadoLugaresDatos.Asignacion?> AsignacionPorIdAsync(System.Data.IDbConnection a, int b, int c) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.AsignacionPorIdAsync(a, b, c);
}
