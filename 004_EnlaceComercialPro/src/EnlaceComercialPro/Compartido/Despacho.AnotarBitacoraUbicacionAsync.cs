/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file:
 * writes a location log entry (Reenvios). The selector is hidden; the one target its call shows is
 * called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task AnotarBitacoraUbicacionAsync(System.Data.IDbConnection a, int? b, string c, string d, int e) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.AnotarBitacoraUbicacionAsync(a, b, c, d, e);
}
