/*
 * Piece of nsg written from its caller (AsistenciaUbicacionController), found in no nsg file:
 * stores an employee's validation mode and answers the previous one (Reenvios). The selector is
 * hidden; the one target its call shows is called directly.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<string> dlta(System.Data.IDbConnection a, int b, string c, string d, int e) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.GuardarValidacionUbicacionAsync(a, b, c, d, e);
}
