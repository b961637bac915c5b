/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file: the
 * active work centres (PersonalDatos). The selector is hidden; the one target its call shows is
 * called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<(int Id, string Nombre)>> CentrosActivosAsync(System.Data.IDbConnection a, int b) => SynoBex.Modulos.Asistencia.Datos.PersonalDatos.CentrosActivosAsync(a);
}
