/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file: the
 * current time in a centre's zone (RelojAsistencia). The selector is hidden; the one target its
 * call shows is called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<System.DateTime> AhoraEnCentroAsync(System.Data.IDbConnection a, int? b, int c) => EnlaceComercialPro.Modulos.Asistencia.Servicios.RelojAsistencia.AhoraAsync(a, b);
}
