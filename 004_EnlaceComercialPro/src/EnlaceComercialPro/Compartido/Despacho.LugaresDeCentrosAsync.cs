/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file: the
 * places linked to some centres (Reenvios). The selector is hidden; the one target its call shows
 * is called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.HashSet<int>> LugaresDeCentrosAsync(System.Data.IDbConnection a, System.Collections.Generic.IEnumerable<int> b, int c) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.IdsDeCentrosAsync(a, b, c);
}
