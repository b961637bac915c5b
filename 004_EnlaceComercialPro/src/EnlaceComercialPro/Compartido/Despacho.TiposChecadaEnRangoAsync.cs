/*
 * Piece of Despacho written from its caller (AsistenciaController.Completar.cs, admin/completar), found in no Despacho
 * file: the punch types already recorded for the employee in the shift's window, inside the transaction. The selector is hidden; the one target its call shows is called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.HashSet<string>> TiposChecadaEnRangoAsync(System.Data.IDbConnection a, int b, System.DateTime c, System.DateTime d, System.Data.IDbTransaction e, int f)
        => EnlaceComercialPro.Modulos.Asistencia.Datos.ChecadasDatos.TiposEnRangoAsync(a, b, c, d, e);
}
