/*
 * The checks BridgePoolAdminServicio calls on BridgePoolStore, written from its callers: the names and
 * instance checks are those of ReglasBridgePoolAdmin, the state folder is its StateRoot, and the
 * preflight connects to the instance and looks the database up in sys.databases, as the older
 * BridgePoolAdminController does.
 */
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

public static class BridgePoolStoreValidacion
{
    extension(BridgePoolStore)
    {
        public static string StateBasePath => ReglasBridgePoolAdmin.StateRoot;

        public static bool IsValidDatabaseName(string? nombre) => ReglasBridgePoolAdmin.EsIdentValido(nombre);

        public static bool IsValidDataSource(string? dataSource) =>
            !string.IsNullOrWhiteSpace(dataSource) && ReglasBridgePoolAdmin.EsDataSourceValido(dataSource);

        public static async Task<bool> EsperarSqlConexionAsync(string cadenaMaster, string dbName)
        {
            await using var cn = new SqlConnection(cadenaMaster);
            await cn.OpenAsync();
            await using var q = cn.CreateCommand();
            q.CommandText = "SELECT COUNT(*) FROM sys.databases WHERE name = @n";
            q.Parameters.AddWithValue("@n", dbName);
            return Convert.ToInt32(await q.ExecuteScalarAsync()) > 0;
        }
    }
}
