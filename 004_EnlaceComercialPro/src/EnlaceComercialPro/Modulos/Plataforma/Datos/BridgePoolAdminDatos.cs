/*
 * Opens a short-lived SqlConnection on each call and counts the matching rows in sys.databases, so
 * each check costs one connection and one query.
 */
using Microsoft.Data.SqlClient;
using Dapper;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Operaciones de base de datos del <b>BridgePool</b>.
/// Capa Datos (ADO.NET + Dapper). No aplica reglas de negocio.
///
/// <para><b>ExisteBaseAsync</b>: devuelve <c>true</c> si existe una base de datos en el servidor
/// con el nombre indicado (se consulta el catálogo <c>sys.databases</c> usando la conexión MASTER).</para>
/// </summary>
public static class BridgePoolAdminDatos
{
    public static async Task<bool> ExisteBaseAsync(string connectionStringMaster, string dbName)
    {
        // The connection is disposed asynchronously when the method returns, and Dapper opens it
        // for the query.
        await using var c = new SqlConnection(connectionStringMaster);
        // The name is sent as a parameter rather than being concatenated into the SQL text.
        var n = await c.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM sys.databases WHERE name = @n;", new { n = dbName });
        return n > 0;
    }
}
