/*
 * Finds the shared users table and adds the PermisosPersonalizados column to ECP_Usuarios.
 * UbicarAsync searches INFORMATION_SCHEMA on a connection the caller owns. CadenaEn points a
 * connection string at the database that search reports.
 * AsegurarColumnaPermisosPersonalizadosAsync runs the migration script, which is safe to repeat
 * because it checks for the table and the column first.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>Localización de la tabla compartida de usuarios y migración de esquema.</summary>
public static class UsuariosEsquemaDatos
{
    /// <summary>
    /// After the column is added with default 0, a user is marked custom when their trimmed
    /// Permisos differs from that of the profile named by their Rol, with NULL counted as empty. A
    /// user with no matching profile therefore gets marked only for non-blank permissions. Without
    /// ECP_Perfiles, every user is marked. The UPDATEs run inside EXEC so they compile only after
    /// the ALTER has created the column.
    /// </summary>
    public const string SqlColumnaPermisosPersonalizados = """

            IF OBJECT_ID('ECP_Usuarios','U') IS NOT NULL AND COL_LENGTH('ECP_Usuarios','PermisosPersonalizados') IS NULL
            BEGIN
                ALTER TABLE ECP_Usuarios ADD PermisosPersonalizados BIT NOT NULL CONSTRAINT DF_ECP_Usuarios_PP DEFAULT 0;
                IF OBJECT_ID('ECP_Perfiles') IS NOT NULL
                    EXEC('UPDATE u SET u.PermisosPersonalizados = 1
                          FROM ECP_Usuarios u
                          LEFT JOIN ECP_Perfiles p ON p.Nombre = u.Rol
                          WHERE LTRIM(RTRIM(ISNULL(u.Permisos,''''))) <> LTRIM(RTRIM(ISNULL(p.Permisos,'''')))');
                ELSE
                    EXEC('UPDATE ECP_Usuarios SET PermisosPersonalizados = 1');
            END
""";

    /// <summary>
    /// An exact name match is preferred over a name ending in '.' plus tabla. Base is the text
    /// before the first dot; for example, 'Central.tbUsuarios' gives 'Central'. When there is no
    /// match, both fields are null.
    /// </summary>
    public static async Task<(string? Base, string? QualTabla)> UbicarAsync(SqlConnection db, string? tabla)
    {
        return await db.QueryFirstOrDefaultAsync<(string? Base, string? QualTabla)>("""
            SELECT TOP 1 CASE WHEN CHARINDEX('.', TABLE_NAME) > 0
                              THEN SUBSTRING(TABLE_NAME, 1, CHARINDEX('.', TABLE_NAME) - 1)
                              ELSE REPLACE(@tabla, '[', '') END AS Base,
                         REPLACE(TABLE_NAME,'tbUsuarios',@tabla) AS QualTabla
            FROM INFORMATION_SCHEMA.TABLES
            WHERE TABLE_NAME = @tabla OR TABLE_NAME LIKE '%.' + @tabla
            ORDER BY CASE WHEN TABLE_NAME = @tabla THEN 0 ELSE 1 END
            """, new { tabla });
    }

    /// <summary>
    /// Every other setting of cadena is kept, and only the initial catalog is replaced.
    /// </summary>
    public static string CadenaEn(string cadena, string baseDatos)
        => new SqlConnectionStringBuilder(cadena) { InitialCatalog = baseDatos }.ConnectionString;

    /// <summary>
    /// The connection belongs to the caller and is not disposed here.
    /// </summary>
    public static Task AsegurarColumnaPermisosPersonalizadosAsync(SqlConnection db)
        => db.ExecuteAsync(SqlColumnaPermisosPersonalizados);
}
