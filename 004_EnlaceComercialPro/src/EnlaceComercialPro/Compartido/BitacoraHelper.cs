/*
 * Writes the rows of the product audit log (Inventarios BitacoraProducto) in one statement per
 * batch, all values as parameters. The log's table is not named in the source: the rows go to
 * dbo.ECP_BitacoraProducto, named like the module's other ECP_ tables, with the columns the caller's
 * rows carry. Written from its caller, which catches and logs any failure.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceSuite.Shared.Parametros.Bitacora;

public static class BitacoraHelper
{
    public static async Task InsertarBatchAsync<T>(string connectionString, IReadOnlyCollection<T> entradas)
    {
        if (entradas.Count == 0) return;
        using var db = new SqlConnection(connectionString);
        await db.ExecuteAsync(
            "INSERT INTO dbo.ECP_BitacoraProducto (Usuario, Ip, ProductId, ProductKey, Accion, Campo, Anterior, Nuevo, Lote, Fecha) " +
            "VALUES (@usuario, @ip, @pid, @pk, @accion, @campo, @ant, @nue, @lote, SYSUTCDATETIME())",
            entradas);
    }
}
