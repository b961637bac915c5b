/*
 * Reads and writes a user's chosen dashboard in conf_Usuario and finds the start screen assigned
 * to a role. Every method works on the caller's connection and never disposes it.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>SQL puro de la pantalla Inicio.</summary>
public static class InicioDatos
{
    /// <summary>
    /// The column name goes into the SQL text itself, not as a parameter.
    /// </summary>
    private static string ColTablero => Obf.C(Obf.N.ColTableroId);

    /// <summary>Id del tablero elegido por el usuario (null = el default).</summary>
    public static Task<string?> TableroElegidoAsync(SqlConnection db, int uid) =>
        db.ExecuteScalarAsync<string?>(
          $"SELECT {ColTablero} FROM conf_Usuario WHERE Id=@uid", new { uid });

    /// <summary>Pantalla de inicio asignada al rol en conf_RolModulo.</summary>
    public static async Task<string?> ModuloInicioPerfilAsync(SqlConnection db, string rol)
    {
        string? asignado = await db.ExecuteScalarAsync<string?>(
          @"SELECT TOP 1 M.Ruta FROM conf_RolModulo RM
             JOIN conf_Modulo M ON M.Clave = RM.IdModulo
            WHERE RM.Rol = @rol AND RM.InicioPerfil = 1 AND M.Activo = 1",
          new { rol });
        // Trims the stored route, and gives null when the role has no active start module.
        return asignado?.Trim();
    }

    public static Task GuardarTableroAsync(SqlConnection db, int uid, string valor) =>
        db.ExecuteAsync($"UPDATE conf_Usuario SET {ColTablero}=@valor WHERE Id=@uid",
          new { valor, uid });
}
