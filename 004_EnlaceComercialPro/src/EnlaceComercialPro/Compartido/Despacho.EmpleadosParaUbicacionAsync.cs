/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file: the
 * employees with their principal centre (Reenvios). The selector is hidden; the one target its call
 * shows is called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Asistencia.Modelos.EmpUbicacion>> EmpleadosParaUbicacionAsync(System.Data.IDbConnection a, int? b, int c) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.EmpleadosParaUbicacionAsync(a, b, c);
}
