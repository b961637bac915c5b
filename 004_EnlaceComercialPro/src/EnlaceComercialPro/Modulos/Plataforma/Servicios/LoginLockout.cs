/*
 * Failed-attempt control of the mobile sign-in, written from its caller (MovilLoginServicio): the
 * same per-account attempt procedures as the web sign-in (BloqueoCuentaDatos, reached there through
 * Despacho.ApartarIntentoLoginAsync/ConfirmarFalloLoginAsync/LimpiarIntentosLoginAsync), the security stamp of dbo.Usuario that the mobile profile and token carry,
 * and the in-memory session caches of the user (web revalidation state, mobile tokens).
 */
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Services.Movil;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class LoginLockout
{
    public static Task<bool> PuedeIntentarAsync(SqlConnection db, int idUsuario) => BloqueoCuentaDatos.ApartarIntentoAsync(db, idUsuario);

    public static Task LimpiarIntentosAsync(SqlConnection db, int idUsuario) => BloqueoCuentaDatos.LimpiarAsync(db, idUsuario);

    public static Task<(int Intentos, bool Bloqueado)> IncrementarFalloAsync(SqlConnection db, int idUsuario) => BloqueoCuentaDatos.ConfirmarFalloAsync(db, idUsuario);

    public static async Task<string> NuevoSecStampAsync(SqlConnection db, int idUsuario)
    {
        await db.ExecuteAsync("UPDATE dbo.Usuario SET SecurityStamp = NEWID() WHERE Id = @id AND SecurityStamp IS NULL", new { id = idUsuario });
        return await db.ExecuteScalarAsync<string>("SELECT CAST(SecurityStamp AS NVARCHAR(64)) FROM dbo.Usuario WHERE Id = @id", new { id = idUsuario }) ?? "";
    }

    /// <summary>Drops what is cached of the user's open sessions, so the next request reads the account again.</summary>
    public static void CerrarSesion(int idUsuario)
    {
        EstadoSesionUsuariosCache.Invalidar(idUsuario);
        MovilAuthCache.InvalidarUsuario(idUsuario);
    }

    /// <summary>A new device session was stored: the web revalidation re-reads the account state.</summary>
    public static void MarcarSesion(int idUsuario) => EstadoSesionUsuariosCache.Invalidar(idUsuario);

    public static string DetalleFallo(string motivo, int intentos, bool bloqueado) => ReglasMovilAuth.DetalleFallo(motivo, intentos, bloqueado);
}
