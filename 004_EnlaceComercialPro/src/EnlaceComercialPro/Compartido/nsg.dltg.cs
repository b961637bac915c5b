/*
 * Piece of nsg written from its caller (AsistenciaUbicacionController), found in no nsg file: the
 * places linked to some centres (Reenvios). The selector is hidden; the one target its call shows
 * is called directly.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.HashSet<int>> dltg(System.Data.IDbConnection a, System.Collections.Generic.IEnumerable<int> b, int c) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.IdsDeCentrosAsync(a, b, c);
}
