/*
 * Creates SQL Server connections from a connection string and derives a server-only variant and
 * the database name from it. It also takes and releases application locks owned by the session.
 * Because the lock belongs to the session, the release must run on the same connection that took
 * it, and that connection must stay open in between.
 */
using System.Data;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Datos;

/// <summary>
/// Capa de datos del módulo TMS: conexiones y candados de sesión. Recibe la
/// connection string por parámetro.
/// </summary>
public static class TmsDatos
{
    public static SqlConnection Conexion(string cs) => new(cs);

    /// <summary>
    /// La connection string SIN `Initial Catalog` ni archivo adjunto.
    /// </summary>
    public static string ConexionSinBase(string cs)
    {
        var b = new SqlConnectionStringBuilder(cs);
        // Removing the catalog and the attached file leaves the connection on the login's default
        // database.
        b.Remove("Initial Catalog");
        b.Remove("Attachdbfilename");
        return b.ConnectionString;
    }

    public static string NombreBase(string cs) => new SqlConnectionStringBuilder(cs).InitialCatalog ?? "";

    /// <summary>
    /// sp_getapplock waits up to 10 seconds. A result of 0 or 1 means the lock was granted, and a
    /// negative value means it was not.
    /// </summary>
    public static Task<int> TomarCandadoSesionAsync(IDbConnection db, string recurso) => db.ExecuteScalarAsync<int>(
        "DECLARE @r int; EXEC @r = sp_getapplock @Resource = @res, @LockMode = 'Exclusive', @LockOwner = 'Session', @LockTimeout = 10000; SELECT @r",
        new { res = recurso });

    public static Task SoltarCandadoSesionAsync(IDbConnection db, string recurso) => db.ExecuteAsync(
        "EXEC sp_releaseapplock @Resource = @res, @LockOwner = 'Session'", new { res = recurso });
}
