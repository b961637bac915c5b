/*
 * Lookups and writes for supplier-portal user accounts, each a single Dapper call on the caller's
 * connection, with no state shared between methods. Accounts are found by role, be and empresa.
 * UsuarioOcupadoAsync takes the account's own id alongside the username. CrearCuentaAsync reports
 * only the affected row count, so a new account's id has to be read back by username with
 * IdPorUsuarioAsync before it can be passed to MapearEmpresaAsync.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

/// Política de cuentas del portal de proveedores (alta/actualización LOCAL en EnlaceSuite).
public static class PortalProveedorCuentasDatos
{
    /// <summary>
    /// The row comes back as dynamic, so the columns a caller reads are checked only at runtime,
    /// and a misspelt column fails there.
    /// </summary>
    public static Task<dynamic?> CuentaDeEmpresaAsync(IDbConnection db, string rol, long be, string empresa) =>
        db.QueryFirstOrDefaultAsync<dynamic?>(VentasSql.ComprasPortal.CuentaDeEmpresa, new { r = rol, be, emp = empresa });
    public static Task<int?> IdCuentaDeEmpresaAsync(IDbConnection db, string rol, long be, string empresa) =>
        db.QueryFirstOrDefaultAsync<int?>(VentasSql.ComprasPortal.IdCuentaDeEmpresa, new { r = rol, be, emp = empresa });
    public static Task<int> UsuarioOcupadoAsync(IDbConnection db, string usuario, int idPropio) =>
        db.ExecuteScalarAsync<int>(VentasSql.ComprasPortal.UsuarioOcupado, new { u = usuario, id = idPropio });
    /// <summary>
    /// Casting email to object? lets ?? fall back to DBNull.Value, which sends SQL NULL when no
    /// email is given. Password receives hash exactly as passed, and no hashing happens here.
    /// </summary>
    public static Task<int> CrearCuentaAsync(
        IDbConnection db, string usuario, string hash, string nombre, string rol,
        string permisos, long be, string? email, string empresa) =>
        db.ExecuteAsync(VentasSql.ComprasPortal.CrearCuenta, new
        {
            Usuario = usuario,
            Password = hash,
            Nombre = nombre,
            Rol = rol,
            Permisos = permisos,
            Be = be,
            Email = (object?)email ?? DBNull.Value,
            Emp = empresa
        });
    public static Task<int> ExigirCambioPasswordAsync(IDbConnection db, string usuario) =>
        db.ExecuteAsync(VentasSql.ComprasPortal.ExigirCambioPassword, new { u = usuario });
    /// <summary>
    /// ExecuteScalarAsync&lt;int&gt; yields 0 when the query returns no value, so callers see 0 for
    /// a username that is not found.
    /// </summary>
    public static Task<int> IdPorUsuarioAsync(IDbConnection db, string usuario) =>
        db.ExecuteScalarAsync<int>(VentasSql.ComprasPortal.IdPorUsuario, new { u = usuario });
    public static Task<int> MapearEmpresaAsync(IDbConnection db, int idUsuario, string empresa) =>
        db.ExecuteAsync(VentasSql.ComprasPortal.MapearEmpresa, new { id = idUsuario, e = empresa });
    /// <summary>
    /// The new hash and the email are written together. ActualizarSinPasswordAsync is the variant
    /// that leaves the stored password alone.
    /// </summary>
    public static Task<int> ActualizarConPasswordAsync(
        IDbConnection db, int idUsuario, string usuario, string hash, string? email) =>
        db.ExecuteAsync(VentasSql.ComprasPortal.ActualizarCuentaConPassword, new
        {
            u = usuario, p = hash, e = (object?)email ?? DBNull.Value, id = idUsuario
        });
    public static Task<int> ActualizarSinPasswordAsync(
        IDbConnection db, int idUsuario, string usuario, string? email) =>
        db.ExecuteAsync(VentasSql.ComprasPortal.ActualizarCuentaSinPassword, new
        {
            u = usuario, e = (object?)email ?? DBNull.Value, id = idUsuario
        });
    /// <summary>
    /// The flag is sent as the integer 1 or 0, not as a boolean parameter.
    /// </summary>
    public static Task<int> CambiarActivoAsync(IDbConnection db, int idUsuario, bool activo) =>
        db.ExecuteAsync(VentasSql.ComprasPortal.CambiarActivoCuenta,
            new { a = activo ? 1 : 0, id = idUsuario });
}
