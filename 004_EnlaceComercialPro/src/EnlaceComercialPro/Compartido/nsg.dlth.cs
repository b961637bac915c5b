/*
 * Piece of nsg written from its caller (AsistenciaUbicacionController), found in no nsg file: one
 * site assignment (Reenvios). The selector is hidden; the one target its call shows is called
 * directly.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Asistencia.Datos.EmpleadoLugaresDatos.Asignacion?> dlth(System.Data.IDbConnection a, int b, int c) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.AsignacionPorIdAsync(a, b, c);
}
