/*
 * Piece of Despacho written from its callers (ContratosService), which pass the connection, the SQL, the
 * parameters and the transaction: Dapper's ExecuteAsync, as Despacho.Sistema.cs's seven-argument EjecutarSqlAsync does.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<int> EjecutarSqlAsync(System.Data.IDbConnection a, string b, object c, System.Data.IDbTransaction d = null)
        => Dapper.SqlMapper.ExecuteAsync(a, b, c, d);
}
