/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file: logs
 * a place change for everyone assigned to it (UbicacionBitacoraDatos). The selector is hidden; the
 * one target its call shows is called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<int> AnotarAsignadosLugarAsync(System.Data.IDbConnection a, int b, string c, string d, int e) => EnlaceComercialPro.Modulos.Asistencia.Datos.UbicacionBitacoraDatos.AnotarAsignadosLugarAsync(a, b, c, d);
}
