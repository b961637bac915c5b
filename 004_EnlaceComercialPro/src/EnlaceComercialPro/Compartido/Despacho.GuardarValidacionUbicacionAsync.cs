/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file:
 * stores an employee's validation mode and answers the previous one (Reenvios). The selector is
 * hidden; the one target its call shows is called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<string> GuardarValidacionUbicacionAsync(System.Data.IDbConnection a, int b, string c, string d, int e) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.GuardarValidacionUbicacionAsync(a, b, c, d, e);
}
