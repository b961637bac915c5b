/*
 * The steps of the mobile sign-in, written from their caller (MovilLoginServicio) over the module's
 * own pieces: input and alias rules (ReglasMovilAuth, MovilAuthDefaults), the user row of
 * dbo.Usuario (the table MovilUsuarios loads the profile from), the device sessions and audit of
 * MovilAuthDatos. The login-count statement is not in the source: it is held compile-only ("")
 * and nothing runs while it is empty.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Movil;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class MovilAuth
{
    internal const string SqlNumeroLogin = "";

    public static bool CredencialesBienFormadas(string usuario, string password) => ReglasMovilAuth.EntradaValida(usuario, password);

    /// <summary>A phone number stands for the driver account (principal) or the employee account (alterna).</summary>
    public static bool EsAliasCuenta(string usuario) => ReglasMovilAuth.PareceTelefono(usuario);

    public static string UsuarioPrincipal(string telefono) => MovilAuthDefaults.UsuarioChofer(telefono);

    public static string UsuarioAlterno(string telefono) => MovilAuthDefaults.UsuarioEmpleado(telefono);

    public static async Task<bool> ExisteUsuarioAsync(SqlConnection db, string usuario)
        => await BuscarCuentaAsync(db, usuario) != null;

    public static Task<CuentaLoginMovil?> BuscarCuentaAsync(SqlConnection db, string usuario)
        => db.QueryFirstOrDefaultAsync<CuentaLoginMovil?>("""
            SELECT u.Id AS IdUsuario, u.PasswordHash AS Password, ISNULL(u.Activo, 0) AS Activo,
                   u.BLOQUEADO_HASTA AS BloqueadoHasta, ISNULL(u.MustChangePassword, 0) AS MustChange,
                   CAST(CASE WHEN EXISTS (SELECT 1 FROM plataforma_usuarios_2fa t WHERE t.Usuario = u.Usuario AND t.Habilitado = 1)
                        THEN 1 ELSE 0 END AS bit) AS Totp
            FROM dbo.Usuario u WHERE u.Usuario = @u
            """, new { u = usuario });

    public static Task AuditoriaAsync(SqlConnection db, string usuario, string accion, string detalle, string ip)
        => MovilAuthDatos.AuditarAsync(db, usuario, accion, detalle, ip);

    public static Task<MovilUsuarioInfo?> CargarUsuarioAsync(SqlConnection db, int idUsuario, BridgePoolRegistry registry, IConfiguration cfg)
        => MovilUsuarios.CargarAsync(db, idUsuario, registry, cfg);

    public static Task RevocarDispositivoAsync(SqlConnection db, int dispositivoId, string usuario)
        => MovilAuthDatos.CerrarSesionAsync(db, dispositivoId, usuario);

    public static bool EsCodigoTotpValido(string codigo) => ReglasMovilAuth.CodigoConLargoValido(codigo);

    public static Task IncrementarNumeroLoginAsync(SqlConnection db, int idUsuario)
        => SqlNumeroLogin.Length == 0 ? Task.CompletedTask : db.ExecuteAsync(SqlNumeroLogin, new { id = idUsuario });

    public static string Recortar(string? s, int max) => ReglasMovilAuth.Recortar(s, max);

    public static string NuevoRefreshToken() => MovilAuthDefaults.NuevoToken();

    public static string HashToken(string token) => MovilAuthDefaults.Hash(token);

    public static Task<int> GuardarDispositivoAsync(SqlConnection db, int idUsuario, string usuario, string tokenHash,
        string secStamp, string modelo, string appVersion, string uid, string ip)
        => MovilAuthDatos.CrearDispositivoAsync(db, idUsuario, usuario, tokenHash, secStamp, modelo, appVersion, uid, ip,
            MovilAuthDefaults.MaxDispositivosPorUsuario);

    public static string DetalleDispositivo(int dispositivoId, string? modelo, string? appVersion)
        => ReglasMovilAuth.DetalleExito(dispositivoId, modelo ?? "", appVersion ?? "");
}
