/*
 * Reads and changes two-factor state in dbo.Usuario, always limited to rows with TIPO_SEGURIDAD
 * 'USUARIO2', and writes entries to dbo.BitacoraSeguridad. The methods share no state and accept
 * any IDbConnection. BloquearAsync sets BLOQUEADO_HASTA to 15 minutes after the current UTC time,
 * so locking at 10:00 UTC stores 10:15 UTC. Locking again later counts from that new moment, not
 * from the old value. EstadoAsync returns that value as a UTC instant. Every audit row gets a UTC
 * timestamp, TIPO 'SEGURIDAD' and RESULTADO 'OK'. HashPasswordAsync returns "" both when no row
 * exists and when the stored hash is NULL.
 */
using System;
using System.Data;
using System.Threading.Tasks;
using Dapper;
namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Acceso a <c>dbo.Usuario</c> (filas con <c>TIPO_SEGURIDAD='USUARIO2'</c>) y a
/// <c>dbo.BitacoraSeguridad</c> para la configuración de 2FA por app autenticadora.
/// </summary>
public static class CuentaTotpDatos
{
    /// <summary>
    /// Escribe una entrada en <c>dbo.BitacoraSeguridad</c> (el usuario se deja vacío — "" — si no
    /// hay sesión, no NULL).
    /// </summary>
    public static Task AuditarAsync(IDbConnection db, string usuario, string accion, string detalle, string ip) =>
        db.ExecuteAsync("""
            INSERT INTO dbo.BitacoraSeguridad (FECHA, TIPO, USUARIO, ACCION, DETALLE, DIRECCION_IP, RESULTADO)
            VALUES (GETUTCDATE(), 'SEGURIDAD', @Usuario, @Accion, @Detalle, @IP, 'OK')
            """, new { Usuario = usuario ?? "", Accion = accion, Detalle = detalle, IP = ip });

    /// <summary>
    /// Estado del 2FA del usuario (<c>TIPO_SEGURIDAD='USUARIO2'</c>) o <c>null</c> si no existe.
    /// </summary>
    public static Task<EstadoCuenta?> EstadoAsync(IDbConnection db, string usuario) =>
        db.QueryFirstOrDefaultAsync<EstadoCuenta>("""
            SELECT Activo, BLOQUEADO_HASTA AS BloqueadoHasta,
                   ISNULL(SECURITY_STAMP,'') AS SecurityStamp
            FROM dbo.Usuario WHERE USUARIO=@u AND TIPO_SEGURIDAD='USUARIO2';
            """, new { u = usuario });

    /// <summary>
    /// Bloquea la cuenta temporalmente. Sin chequear fila afectada.
    /// </summary>
    public static Task BloquearAsync(IDbConnection db, string usuario) =>
        db.ExecuteAsync("""
            UPDATE dbo.Usuario SET BLOQUEADO_HASTA=DATEADD(MINUTE,15,GETUTCDATE())
            WHERE USUARIO=@u AND TIPO_SEGURIDAD='USUARIO2';
            """, new { u = usuario });

    /// <summary>
    /// El hash de contraseña guardado, o "" si no hay.
    /// </summary>
    public static async Task<string> HashPasswordAsync(IDbConnection db, string usuario) =>
        await db.ExecuteScalarAsync<string>("""
            SELECT ISNULL(PasswordHash,'') FROM dbo.Usuario
            WHERE USUARIO=@u AND TIPO_SEGURIDAD='USUARIO2';
            """, new { u = usuario }) ?? "";

    /// <summary>Lo único que el flujo de cuentas necesita leer del estado del 2FA.</summary>
    public sealed class EstadoCuenta
    {
        /// <summary>
        /// Mapped by name from the Activo column.
        /// </summary>
        public bool Activo { get; set; }
        /// <summary>
        /// Null when BLOQUEADO_HASTA is NULL; otherwise the UTC time written by BloquearAsync.
        /// </summary>
        public DateTime? BloqueadoHasta { get; set; }
        /// <summary>
        /// Never null when loaded by EstadoAsync, since the query applies ISNULL; the "" default
        /// covers instances built elsewhere.
        /// </summary>
        public string SecurityStamp { get; set; } = "";
    }
}
