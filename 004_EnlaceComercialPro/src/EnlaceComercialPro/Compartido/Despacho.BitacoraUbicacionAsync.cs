/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file: an
 * employee's latest location log entries (Reenvios). The selector is hidden; the one target its
 * call shows is called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<(string Tipo, string Patron, System.DateTime Fecha)>> BitacoraUbicacionAsync(System.Data.IDbConnection a, int b, int c, int d) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.BitacoraUbicacionAsync(a, b, c, d);
}
