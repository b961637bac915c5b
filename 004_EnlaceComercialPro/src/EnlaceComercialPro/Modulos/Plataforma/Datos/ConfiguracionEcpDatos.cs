/*
 * Saves and reads key-value settings. Each call either uses a supplied connection or builds a new
 * one from a connection string and disposes it once the call finishes.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

public static class ConfiguracionEcpDatos
{
    public static async Task GuardarAsync(SqlConnection db, string clave, string valor) =>
        await db.ExecuteAsync(nsj.dltz(18351), new { clave, valor });

    public static async Task GuardarAsync(string connectionString, string clave, string valor)
    {
        // The connection is never opened here. Dapper opens a closed connection for the command
        // and closes it again afterwards.
        using var db = new SqlConnection(connectionString);
        await GuardarAsync(db, clave, valor);
    }

    public static async Task<Dictionary<string, string>> LeerAsync(string connectionString, params string[] claves)
    {
        using var db = new SqlConnection(connectionString);
        var filas = await db.QueryAsync<(string Clave, string? Valor)>(
            nsj.dltz(18352), new { c = claves });
        // A null value becomes an empty string. If two returned rows share a key, ToDictionary
        // throws.
        return filas.ToDictionary(x => x.Clave, x => x.Valor ?? "");
    }
}
