/*
 * SqlConnectionFactory, written from its callers (ProductosSDKController.11.cs): an opened connection
 * for the given connection string; the caller owns and disposes it.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

public static class SqlConnectionFactory
{
    public static async Task<SqlConnection> OpenAsync(string connectionString)
    {
        var cn = new SqlConnection(connectionString);
        await cn.OpenAsync();
        return cn;
    }
}
