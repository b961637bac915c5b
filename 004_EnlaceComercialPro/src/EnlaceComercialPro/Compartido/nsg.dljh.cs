/*
 * Piece of nsg written from its caller (AsistenciaUbicacionController), found in no nsg file: every
 * employee's validation mode (ValidacionUbicacionDatos). The selector is hidden; the one target its
 * call shows is called directly.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.Dictionary<int, string>> dljh(System.Data.IDbConnection a, int b) => EnlaceComercialPro.Modulos.Asistencia.Datos.ValidacionUbicacionDatos.TodasAsync(a);
}
