/*
 * Startup checks run directly on a SqlConnection: reading version values, setting the
 * compatibility level, testing whether the capa_comercial schema exists and looking up a company
 * name.
 */
using Microsoft.Data.SqlClient;
using Dapper;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

public static class ArranqueDatos
{
    public static (int Version, int Compat) VersionYCompatibilidad(SqlConnection c)
    {
        using var cmd = new SqlCommand("SELECT CAST(SERVERPROPERTY('ProductMajorVersion') AS int), (SELECT compatibility_level FROM sys.databases WHERE name = DB_NAME());", c);
        using var r = cmd.ExecuteReader();
        r.Read();
        // A DBNull in either column becomes 0 rather than throwing.
        var num = r.IsDBNull(0) ? 0 : Convert.ToInt32(r.GetValue(0));
        var compat = r.IsDBNull(1) ? 0 : Convert.ToInt32(r.GetValue(1));
        return (num, compat);
    }

    public static void SubirCompatibilidad130(SqlConnection c)
    {
        using var cmd = new SqlCommand("ALTER DATABASE CURRENT SET COMPATIBILITY_LEVEL = 130;", c);
        cmd.ExecuteNonQuery();
    }

    public static async Task<bool> SinComercialAsync(SqlConnection c)
    {
        var existe = await c.ExecuteScalarAsync<int?>("""
            SELECT 1 FROM information_schema.schemata WHERE schema_name = 'capa_comercial'
            """);
        // A missing schema gives no row, so the result is null and the method returns false. It
        // returns true only when capa_comercial exists.
        return existe.GetValueOrDefault() == 1;
    }

    public static Task<string?> NombreEmpresaAsync(SqlConnection c, long empresaId)
        => c.QueryFirstOrDefaultAsync<string>(
            "SELECT nombre_empresa FROM cat_config.empresa WHERE id_empresa = @id", new { id = empresaId });
}
