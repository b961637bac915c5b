/*
 * Creates the personal database on the connection's server when missing, via master and a guarded
 * CREATE DATABASE.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static partial class PersonalSchema
{
    /// <summary>Crea la base de personal en la instancia de la cadena si aun no existe.</summary>
    private static void CrearBbdd(string connString, string db, Microsoft.Extensions.Logging.ILogger? log)
    {
        // Connects to master, since the target may not exist yet.
        var b = new SqlConnectionStringBuilder(connString) { InitialCatalog = "master" };
        using var cn = new SqlConnection(b.ConnectionString);
        cn.Open();
        // CREATE DATABASE takes no parameter, so QUOTENAME builds the bracketed name.
        using var cmd = new SqlCommand(
            "IF DB_ID(@db) IS NULL BEGIN DECLARE @s nvarchar(max) = N'CREATE DATABASE ' + QUOTENAME(@db); EXEC (@s); END", cn);
        cmd.Parameters.AddWithValue("@db", db);
        cmd.ExecuteNonQuery();
        log?.LogInformation("Base de personal {Db} verificada", db);
    }
}
