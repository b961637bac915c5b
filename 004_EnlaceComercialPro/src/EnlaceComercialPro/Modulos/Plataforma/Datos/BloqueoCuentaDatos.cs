/*
 * Counts failed logins per user through stored procedures, passing MaxIntentos and MinutosBloqueo
 * so the attempt limit and lock length come from these constants.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

public static class BloqueoCuentaDatos
{
    public const int MaxIntentos = 5;
    public const int MinutosBloqueo = 30;

    public static Task<int> LiberarIntentoAsync(IDbConnection db, int idUsuario)
        => db.ExecuteAsync("usp_UsuarioApartarIntento", new { id = idUsuario });

    public static async Task<bool> ApartarIntentoAsync(IDbConnection db, int idUsuario)
    {
        // A null scalar means no attempt could be reserved, so a lock is requested with the same
        // limits and false is returned.
        var disponible = await db.ExecuteScalarAsync<int?>("usp_UsuarioApartarIntento",
            new { id = idUsuario, max = MaxIntentos });
        if (disponible.HasValue) return true;
        await db.ExecuteAsync("usp_UsuarioBloqueoSolicitar", new { id = idUsuario, max = MaxIntentos, min = MinutosBloqueo });
        return false;
    }

    public static async Task<(int Intentos, bool Bloqueado)> ConfirmarFalloAsync(IDbConnection db, int idUsuario)
    {
        // When no row comes back the default tuple is used, giving zero attempts and not locked.
        var r = await db.QueryFirstOrDefaultAsync<(int Intentos, DateTime? Bloqueo)>(
            "usp_UsuarioConfirmarFallo", new { id = idUsuario, max = MaxIntentos, min = MinutosBloqueo });
        // A user counts as locked only while the stored lock time is later than UTC now, so a past
        // or null time means unlocked.
        var bloqueado = r.Bloqueo.HasValue && r.Bloqueo.Value > DateTime.UtcNow;
        return (r.Intentos, bloqueado);
    }

    public static async Task<int> IdPorUsuarioAsync(IDbConnection db, string usuario)
    {
        // An unknown user name makes the scalar null, which becomes 0.
        var id = await db.ExecuteScalarAsync<int?>("usp_UsuarioIdPorUsuario", new { u = usuario });
        return id ?? 0;
    }

    public static Task<int> LimpiarAsync(IDbConnection db, int idUsuario)
        => db.ExecuteAsync("usp_UsuarioLimpiarIntentos", new { id = idUsuario });
}
