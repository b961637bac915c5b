/*
 * Piece of nsg written from its caller (AsistenciaUbicacionController), found in no nsg file: the
 * employees with their principal centre (Reenvios). The selector is hidden; the one target its call
 * shows is called directly.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Asistencia.Modelos.EmpUbicacion>> dlsx(System.Data.IDbConnection a, int? b, int c) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.EmpleadosParaUbicacionAsync(a, b, c);
}
