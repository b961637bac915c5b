/*
 * Piece of nsg written from its caller (AsistenciaUbicacionController), found in no nsg file: an
 * employee's latest location log entries (Reenvios). The selector is hidden; the one target its
 * call shows is called directly.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<(string Tipo, string Patron, System.DateTime Fecha)>> dltb(System.Data.IDbConnection a, int b, int c, int d) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.BitacoraUbicacionAsync(a, b, c, d);
}
