using Dapper;
using Microsoft.Data.SqlClient;
using System.Security.Cryptography;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Datos de la cuenta: login, cambio forzoso de clave y recuperación por correo.
/// </summary>
public static class CuentaDatos
{
    // ─────────────────────────────────────────────────────────────────────
    // Bitácora
    // ─────────────────────────────────────────────────────────────────────

    /// <summary>Registra una acción del usuario en la tabla Bitacora.</summary>
    public static Task AuditarAsync(
        SqlConnection db,
        string usuario,
        string accion,
        string detalle,
        string ip)
    {
        return DbW.X(
            db,
            @"INSERT INTO Bitacora (tA_Usuario, tA_Accion, tA_Detalle, tDate, tIP)
              VALUES (@Usuario, @Accion, @Detalle, GETDATE(), @IP)",
            new
            {
                Usuario = usuario,
                Accion = accion,
                Detalle = detalle,
                IP = ip
            },
            set: false);
    }

    // ─────────────────────────────────────────────────────────────────────
    // Login / logout
    // ─────────────────────────────────────────────────────────────────────

    /// <summary>Trae el registro del usuario; la consulta depende de la bandera HMAC de Config.</summary>
    public static async Task<UsuarioLogin?> UsuarioAsync(SqlConnection db, string usuario)
    {
        var hmac = await db.ExecuteScalarAsync<int>("SELECT HMAC FROM Config");
        var sql = hmac == 1
            ? @"SELECT ID_USUARIO AS IdUsuario,
                       CONVERT(varchar(200), TRY_CONVERT(varbinary(200), Usuario,  2), 0) AS UsuarioPlano,
                       CONVERT(varchar(200), TRY_CONVERT(varbinary(200), Nombre,   2), 0) AS NombrePlano,
                       CONVERT(varchar(200), TRY_CONVERT(varbinary(200), Rol,      2), 0) AS RolPlano,
                       Nomina, Correo, Bloqueado, Clave, CambioPendiente
                FROM USUARIO WHERE Usuario = CONVERT(VARCHAR,HASHBYTES('SHA1',@user),2)"
            : @"SELECT ID_USUARIO AS IdUsuario, Usuario AS UsuarioPlano, Nombre AS NombrePlano,
                       Rol AS RolPlano, Nomina, Correo, Bloqueado, Clave, CambioPendiente
                FROM USUARIO WHERE Usuario = @user";

        return await db.QueryFirstOrDefaultAsync<UsuarioLogin?>(sql, new { user = usuario });
    }

    /// <summary>Banderas de imagen del usuario.</summary>
    public static Task<BanderasLogin?> BanderasAsync(SqlConnection db, int idUsuario)
        => db.QueryFirstOrDefaultAsync<BanderasLogin?>(
            @"SELECT CASE WHEN ImagenAd IS NULL THEN 0 ELSE 1 END AS TieneImagen,
                     CASE WHEN ImagenBW IS NULL THEN 0 ELSE 1 END AS TieneImagenBw
              FROM USUARIO WHERE ID_USUARIO = @Id",
            new { Id = idUsuario });

    /// <summary>
    /// “Sembrar sello”: si el usuario no tiene sello guardado, genera y guarda uno;
    /// devuelve el sello actual.
    /// </summary>
    public static async Task<string> SembrarSelloAsync(SqlConnection db, int idUsuario)
    {
        await DbW.X(db, "UPDATE USUARIO SET Sello = CONVERT(VARCHAR(36), NEWID()) WHERE ID_USUARIO = @Id AND Sello IS NULL", new { Id = idUsuario });
        return await db.ExecuteScalarAsync<string>("SELECT Sello FROM USUARIO WHERE ID_USUARIO = @Id", new { Id = idUsuario }) ?? "";
    }

    /// <summary>ClaveSucursal del usuario (NULL si no aplica).</summary>
    public static Task<int?> SucursalAsync(SqlConnection db, int idUsuario)
        => db.QueryFirstOrDefaultAsync<int?>(
            "SELECT u.ClaveSucursal FROM USUARIO AS u WHERE ID_USUARIO = @uid",
            new { uid = idUsuario });

    /// <summary>Nombres de empresa a los que el usuario está permitido (PERMISO_USR).</summary>
    public static async Task<List<string>> EmpresasAsync(SqlConnection db, int idUsuario)
    {
        return (await db.QueryAsync<string>("\r\n            SELECT e.Nom_Comercial_Config\r\n            FROM dbo.Empresas e\r\n            INNER JOIN dbo.PERMISO_USR p ON p.IdEmpresa = e.ID_Config\r\n            WHERE p.Usuario = @Id", new { Id = idUsuario })).ToList();
    }

    /// <summary>
    /// Nombres de empresa a las que el usuario puede entrar en el módulo de Nómina
    /// (PERMISO_NOMINA_USR): misma forma que EmpresasAsync, pero su propio permiso.
    /// </summary>
    public static async Task<List<string>> EmpresasNominaAsync(SqlConnection db, int idUsuario)
    {
        return (await db.QueryAsync<string>("\r\n            SELECT e.Nom_Comercial_Config\r\n            FROM dbo.Empresas e\r\n            INNER JOIN dbo.PERMISO_NOMINA_USR p ON p.IdEmpresa = e.ID_Config\r\n            WHERE p.Usuario = @Id", new { Id = idUsuario })).ToList();
    }

    /// <summary>
    /// ¿El perfil del rol del usuario es Interno? NULL si el rol no existe.
    /// </summary>
    public static Task<bool?> PerfilEsInternoAsync(SqlConnection db, string rol)
    {
        return db.ExecuteScalarAsync<bool?>(@"
            SELECT TOP 1 pu.Interno FROM dbo.Perfil_Usuario pu
            INNER JOIN dbo.Rol_Usuario ru ON pu.Id_Perfil = ru.Perfil
            WHERE ru.rolUsuario = @rol", new { rol });
    }

    /// <summary>Logout: SELLO = NULL para invalidar el pasaporte firmado.</summary>
    public static Task RotarSelloAsync(SqlConnection db, string usuario)
        => DbW.X(db, "UPDATE USUARIO SET SELLO = NULL WHERE Usuario = CASE WHEN (SELECT TOP 1 HMAC FROM Config) = 1 THEN CONVERT(VARCHAR,HASHBYTES('SHA1',@u),2) ELSE @u END", new { u = usuario });

    // ─────────────────────────────────────────────────────────────────────
    // Cambio forzoso
    // ─────────────────────────────────────────────────────────────────────

    /// <summary>Re-busca por SHA1 del usuario para el paso 2 del forzoso.</summary>
    public static async Task<string> HashParaCambioForzosoAsync(SqlConnection db, int idUsuario)
        => await db.ExecuteScalarAsync<string>("SELECT CONVERT(VARCHAR,HASHBYTES('SHA1',Usuario),2) FROM USUARIO WHERE ID_USUARIO = @Id", new { Id = idUsuario }) ?? "";

    /// <summary>UPDATE de Clave por hash sha-1 y downgrade HMAC.</summary>
    public static Task<int> CambiarClaveForzadaAsync(SqlConnection db, int idUsuario, string hash)
        => DbW.X(db,
            "UPDATE USUARIO SET HMAC=0, Clave = CONVERT(VARCHAR,HASHBYTES('SHA1', @P),2) WHERE ID_USUARIO = @Id",
            new { P = hash, Id = idUsuario });

    // ─────────────────────────────────────────────────────────────────────
    // Recuperación por correo
    // ─────────────────────────────────────────────────────────────────────

    /// <summary>Trae el usuario por correo exacto (paso 1 de OlvidoContraesena).</summary>
    public static Task<UsuarioCorreo?> UsuarioPorCorreoAsync(SqlConnection db, string email)
        => db.QueryFirstOrDefaultAsync<UsuarioCorreo?>(
            "SELECT u.ID_USUARIO AS IdUsuario, u.Usuario AS UsuarioPlano, u.Nombre AS NombrePlano, u.Correo FROM USUARIO AS u WHERE u.Correo = @Email",
            new { Email = email });

    /// <summary>Guarda el hash del token de reset y su vencimiento.</summary>
    public static Task GuardarTokenAsync(SqlConnection db, int idUsuario, string tokenHash, DateTime vence)
        => DbW.X(db,
            "UPDATE USUARIO SET ResetToken = @Token, ResetVence = @Expiry WHERE ID_USUARIO = @Id",
            new { Token = tokenHash, Expiry = vence, Id = idUsuario });

    /// <summary>Busca el usuario por token de reset (paso 1).</summary>
    public static Task<TokenReset?> TokenAsync(SqlConnection db, string tokenHash)
        => db.QueryFirstOrDefaultAsync<TokenReset?>(@"
            SELECT u.ID_USUARIO AS IdUsuario, u.Correo, u.ResetVence AS Vence
            FROM dbo.USUARIO u
            WHERE u.ResetToken = @Token",
            new { Token = tokenHash });

    /// <summary>UPDATE de Clave por id y downgrade HMAC, validando el token.</summary>
    public static Task<int> RestablecerAsync(SqlConnection db, int idUsuario, string tokenHash, string hash)
        => DbW.X(db, @"
            UPDATE dbo.USUARIO
            SET Clave = CONVERT(VARCHAR,HASHBYTES('SHA1', @Pass), 2), HMAC = 0, CambioPendiente = 0,
                ResetToken = NULL, ResetVence = NULL, SELLO = NULL
            WHERE ID_USUARIO = @Id AND ResetToken = @TokenHash",
            new { Pass = hash, Id = idUsuario, TokenHash = tokenHash });
}
