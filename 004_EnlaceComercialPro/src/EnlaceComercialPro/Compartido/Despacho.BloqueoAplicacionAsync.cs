/*
 * Piece of Despacho written from its caller (AsistenciaController.Completar.cs, admin/completar), found in no Despacho
 * file: the application lock of the employee's day, held by the transaction (below zero: not granted). The selector is hidden; the one target its call shows is called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<int> BloqueoAplicacionAsync(System.Data.IDbConnection a, System.Data.IDbTransaction b, string c, int d, int e)
        => SynoBex.Data.Sql.DbSql.BloqueoAplicacionAsync(a, b, c, d);
}
