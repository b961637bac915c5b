/*
 * Piece of nsg written from its caller (AsistenciaUbicacionController), found in no nsg file: the
 * current time in a centre's zone (RelojAsistencia). The selector is hidden; the one target its
 * call shows is called directly.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<System.DateTime> dlmw(System.Data.IDbConnection a, int? b, int c) => EnlaceComercialPro.Modulos.Asistencia.Servicios.RelojAsistencia.AhoraAsync(a, b);
}
