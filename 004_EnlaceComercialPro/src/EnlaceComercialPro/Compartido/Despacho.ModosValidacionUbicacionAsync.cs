/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file: every
 * employee's validation mode (ValidacionUbicacionDatos). The selector is hidden; the one target its
 * call shows is called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.Dictionary<int, string>> ModosValidacionUbicacionAsync(System.Data.IDbConnection a, int b) => EnlaceComercialPro.Modulos.Asistencia.Datos.ValidacionUbicacionDatos.TodasAsync(a);
}
