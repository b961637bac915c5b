/*
 * Hands the callers a new, unopened SQL Server connection for the connection string they give
 * (they open and dispose it). Written from its callers.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Data;

public static class DbConnectionFactory
{
    public static SqlConnection Crear(string connectionString) => new(connectionString);
}
