/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file: adds
 * a centre or place to an employee's allowed sites (Reenvios). The selector is hidden; the one
 * target its call shows is called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<int> AgregarLugarEmpleadoAsync(System.Data.IDbConnection a, int b, int? c, int? d, System.DateTime? e, System.DateTime? f, string g, int h) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.AgregarLugarEmpleadoAsync(a, b, c, d, e, f, g, h);
}
