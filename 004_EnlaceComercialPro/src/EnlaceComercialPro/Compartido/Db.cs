/*
 * EnlaceSuite.Shared.Db, written from its caller (Finanzas' CFDI rebuild, CpDocumentoEmitido):
 * a company connection with its own connect timeout.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceSuite.Shared;

public static class Db
{
    // Not opened here: Dapper opens it for its first command.
    public static SqlConnection Dine(string connectionString, int connectTimeoutSeconds = 15)
        => new(new SqlConnectionStringBuilder(connectionString) { ConnectTimeout = connectTimeoutSeconds }.ConnectionString);
}
