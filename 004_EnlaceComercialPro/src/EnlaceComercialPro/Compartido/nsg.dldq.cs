/*
 * Piece of nsg written from its caller (AsistenciaUbicacionController), found in no nsg file: the
 * active work centres (PersonalDatos). The selector is hidden; the one target its call shows is
 * called directly.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<(int Id, string Nombre)>> dldq(System.Data.IDbConnection a, int b) => SynoBex.Modulos.Asistencia.Datos.PersonalDatos.CentrosActivosAsync(a);
}
