using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Where the users and profiles tables live (written from its caller, PerfilesDatos.EnsurePerfilesTable):
/// the database of the server that holds a table, the configuration the program started with and its
/// main connection string.
/// </summary>
public static class SistemaUsuariosCxBds
{
    /// <summary>The program's configuration, as the start set it (BaseMaestra.Config).</summary>
    public static IConfiguration? Configuracion => EnlaceComercialPro.Services.Maestra.BaseMaestra.Config;

    public static string? CadenaPrincipal(IConfiguration config)
    {
        var cadena = config.GetConnectionString("DefaultConnection");
        return string.IsNullOrWhiteSpace(cadena) ? null : cadena;
    }

    /// <summary>
    /// (null, current database) when the connection's database holds the table; (other, other) when
    /// another database of the server does; ("", null) when none does.
    /// </summary>
    public static async Task<(string? Otra, string? BaseDatos)> UbicacionAsync(SqlConnection db, string tabla)
    {
        var baseDatos = await db.QueryFirstOrDefaultAsync<string>(@"SELECT TOP 1 d.name FROM sys.databases d
            WHERE d.state = 0 AND HAS_DBACCESS(d.name) = 1
              AND OBJECT_ID(QUOTENAME(d.name) + N'.dbo.' + QUOTENAME(@tabla), 'U') IS NOT NULL
            ORDER BY CASE WHEN d.name = DB_NAME() THEN 0 ELSE 1 END, d.name", new { tabla });
        if (baseDatos == null) return ("", null);
        return string.Equals(baseDatos, db.Database, StringComparison.OrdinalIgnoreCase) ? (null, baseDatos) : (baseDatos, baseDatos);
    }

    /// <summary>Compile-only: what this step writes to the users table is not in the source; it does nothing.</summary>
    public static Task PropagarInterinos(SqlConnection db) => Task.CompletedTask;
}
