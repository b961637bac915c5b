/*
 * Piece of nsg written from its caller (AsistenciaUbicacionController), found in no nsg file:
 * writes a location log entry (Reenvios). The selector is hidden; the one target its call shows is
 * called directly.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task dlsz(System.Data.IDbConnection a, int? b, string c, string d, int e) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.AnotarBitacoraUbicacionAsync(a, b, c, d, e);
}
