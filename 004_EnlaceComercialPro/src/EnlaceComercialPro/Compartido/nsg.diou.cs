/*
 * Piece of nsg written from its caller (AsistenciaUbicacionController), found in no nsg file: logs
 * a place change for everyone assigned to it (UbicacionBitacoraDatos). The selector is hidden; the
 * one target its call shows is called directly.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<int> diou(System.Data.IDbConnection a, int b, string c, string d, int e) => EnlaceComercialPro.Modulos.Asistencia.Datos.UbicacionBitacoraDatos.AnotarAsignadosLugarAsync(a, b, c, d);
}
