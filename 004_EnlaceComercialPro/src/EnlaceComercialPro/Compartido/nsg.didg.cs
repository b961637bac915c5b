/*
 * Piece of nsg written from its callers (ContratosService), which pass the connection, the SQL, the
 * parameters and the transaction: Dapper's ExecuteAsync, as nsg.4.cs's seven-argument didg does.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<int> didg(System.Data.IDbConnection a, string b, object c, System.Data.IDbTransaction d = null)
        => Dapper.SqlMapper.ExecuteAsync(a, b, c, d);
}
