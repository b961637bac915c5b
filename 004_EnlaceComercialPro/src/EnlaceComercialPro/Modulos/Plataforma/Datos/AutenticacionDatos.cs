/*
 * Loads the session data of one signed-in user (permissions, role, active flag and security stamp)
 * from capa_negocio.usuario_usuario, returning null when the id matches no row.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

public static class AutenticacionDatos
{
    public sealed class UsuarioSesion
    {
        public string? Permisos { get; set; }
        public string? Rol { get; set; }
        /// <summary>
        /// Typed object, so Dapper keeps whatever type the column yields and the caller must
        /// interpret it.
        /// </summary>
        public object? Activo { get; set; }
        public string? SecurityStamp { get; set; }
    }

    /// <summary>
    /// The stamp alias is built from nameof, so renaming the property keeps the column mapping.
    /// </summary>
    public static Task<UsuarioSesion?> UsuarioSesionAsync(SqlConnection db, int uid)
        => db.QueryFirstOrDefaultAsync<UsuarioSesion>(
            "SELECT permisos, rol::text AS \"Rol\", activo AS \"Activo\"," +
            " security_stamp AS \"" + nameof(UsuarioSesion.SecurityStamp) + "\"" +
            " FROM capa_negocio.usuario_usuario WHERE id_usuario = @uid",
            new { uid });
}
