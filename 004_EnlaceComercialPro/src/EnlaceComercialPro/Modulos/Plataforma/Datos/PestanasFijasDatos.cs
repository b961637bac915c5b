/*
 * Reads and saves one user's pinned-tab settings as a raw JSON string, keyed by user id. Both
 * methods open their own SqlConnection from the given connection string, build the SQL by joining
 * two stored texts around the table name, and run it through Dapper as a scalar.
 */
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Persistencia de la configuración de pestañas fijas por usuario.
/// Abre su propia conexión (no el pool por-request).
/// </summary>
public static class PestanasFijasDatos
{
    /// <summary>
    /// This is a property, so the table name is rebuilt on every access.
    /// </summary>
    private static string Tabla => ConcatSeguro.Transformar(TextosCifrados.Leer(8636), 8);

    /// <summary>Devuelve el JSON crudo o null si no existe.</summary>
    public static async Task<string?> LeerAsync(string cadenaConexion, int idUsuario)
    {
        // Dapper opens the closed connection for the call, and the using disposes it afterwards.
        using var db = new SqlConnection(cadenaConexion);
        return await db.ExecuteScalarAsync<string?>(
            ConcatSeguro.Unir(TextosCifrados.Leer(18418), Tabla, TextosCifrados.Leer(18522), 0),
            new { idUsuario });
    }

    /// <summary>Graba el JSON. true si grabó.</summary>
    public static async Task<bool> GuardarAsync(string cadenaConexion, int idUsuario, string json)
    {
        using var db = new SqlConnection(cadenaConexion);
        var filas = await db.ExecuteScalarAsync<int>(
            ConcatSeguro.Unir(TextosCifrados.Leer(18418), Tabla, TextosCifrados.Leer(18521), 0),
            new { idUsuario, json });
        // Any positive scalar from the statement counts as saved, and zero gives false.
        return filas > 0;
    }
}
