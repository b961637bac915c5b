/*
 * Data access for driver app users, always on a connection the caller supplies, opens and
 * disposes. It lists a company's operators with their app status, finds, creates or updates an
 * account, links it to an operator, and revokes devices or whole accounts. The methods that take
 * an IDbTransaction run a lookup, an insert or update, and the link inside the caller's
 * transaction, so they commit or roll back together. The other methods run outside any
 * transaction.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Consulta y administración de usuarios de la App de Choferes.
/// </summary>
public static class AppChoferDatos
{
    /// <summary>
    /// Writes to the configuration log table, which is a different table from the internet access
    /// panel's log.
    /// </summary>
    public static Task BitacoraAsync(IDbConnection db, string usuario,
        string accion, string detalle, string ip) =>
        db.ExecuteAsync(
            "INSERT INTO ECP_Configuracion_Bitacora (Usuario, Accion, Detalle, IP) " +
            "VALUES (@u, @a, @d, @ip)",
            new { u = usuario, a = accion, d = detalle, ip });

    public static async Task<List<AppChoferEstadoFila>> EstadoAsync(
        IDbConnection db, string empresa)
    {
        // Returns one row per operator of the company. Habilitado is 1 only when an active
        // AppChofer user is linked. EnLinea is the user name on that user's latest open AppChofer
        // session, or null when there is none. Name parts missing from the payroll table become
        // empty strings, so a name can be only spaces.
        var sql = @"
SELECT o.OperadorId AS Id,
       RTRIM(ISNULL(n.Nombre, '')) + ' ' + RTRIM(ISNULL(n.ApellidoPaterno, ''))
           + ' ' + RTRIM(ISNULL(n.ApellidoMaterno, '')) AS Nombre,
       RTRIM(ISNULL(n.ClaveOperador, '')) AS Pin,
       CASE WHEN u.ID IS NOT NULL THEN 1 ELSE 0 END AS Habilitado,
       u.ID AS UsuarioId,
       (SELECT TOP 1 s.Usuario FROM ECP_Configuracion_Sesion s
         WHERE s.IDUsuario = u.ID AND s.FechaSalida IS NULL
           AND s.Tipo = 'AppChofer'
         ORDER BY s.Id DESC) AS EnLinea
FROM ECP_Operador o
LEFT JOIN Nomina_Operador n
      ON n.Empresa = o.Empresa AND n.OperadorId = o.OperadorId
LEFT JOIN ECP_Configuracion_Usuario u
      ON u.Empresa = o.Empresa AND u.OperadorId = o.OperadorId
     AND u.Rol = 'AppChofer' AND u.Estatus = 'Activo'
WHERE o.Empresa = @e
ORDER BY o.OperadorId";
        var rows = await db.QueryAsync<AppChoferEstadoFila>(sql, new { e = empresa });
        return rows.ToList();
    }

    /// <summary>
    /// Matches the user name without regard to case and skips accounts in status Baja. It returns
    /// null when nothing matches.
    /// </summary>
    public static Task<AppChoferUsuarioRow?> UsuarioAsync(
        IDbConnection db, IDbTransaction tx, string usuario) =>
        db.QueryFirstOrDefaultAsync<AppChoferUsuarioRow>(
            "SELECT ID, HashClave, Nombre FROM ECP_Configuracion_Usuario " +
            "WHERE LOWER(Usuario) = LOWER(@u) AND Estatus <> 'Baja'",
            new { u = usuario }, transaction: tx);

    /// <summary>
    /// Overwrites the hash and name, sets the account back to Activo and forces the AppChofer role.
    /// </summary>
    public static Task ActualizarUsuarioChoferAsync(IDbConnection db, IDbTransaction tx,
        int id, string hash, string nombre) =>
        db.ExecuteAsync(
            "UPDATE ECP_Configuracion_Usuario SET HashClave = @p, Nombre = @n, " +
            "Estatus = 'Activo', Rol = 'AppChofer' WHERE ID = @id",
            new { id, p = hash, n = nombre }, transaction: tx);

    public static Task RevocarDispositivosPorPinAsync(IDbConnection db, IDbTransaction tx,
        int id, string yo) =>
        db.ExecuteAsync(
            "UPDATE ECP_Configuracion_DispositivoApp " +
            "SET Revocado = 1, RevocadoPor = @yo, FechaRevocacion = GETDATE() " +
            "WHERE UsuarioId = @id AND Revocado = 0",
            new { id, yo }, transaction: tx);

    /// <summary>
    /// Returns the new row's ID through OUTPUT INSERTED.ID. OperadorId starts as null until
    /// LigarYHabilitarAsync sets it.
    /// </summary>
    public static Task<int> InsertarUsuarioChoferAsync(IDbConnection db, IDbTransaction tx,
        string usuario, string hash, string nombre, string rol, string empresa) =>
        db.ExecuteScalarAsync<int>(@"
INSERT INTO ECP_Configuracion_Usuario
    (Usuario, HashClave, Nombre, Rol, Sucursales, Estatus, Empresa, OperadorId)
OUTPUT INSERTED.ID
VALUES (@u, @p, @n, @r, '', 'Activo', @e, NULL)",
            new { u = usuario, p = hash, n = nombre, r = rol, e = empresa }, transaction: tx);

    /// <summary>
    /// Logs the enabling and then sets company and operator on the user, both inside the caller's
    /// transaction. For operator 42 the detail reads "&lt;yo&gt; habilitó App Chofer (operador
    /// 42)".
    /// </summary>
    public static Task LigarYHabilitarAsync(IDbConnection db, IDbTransaction tx,
        int id, string empresa, int operadorId, string yo) => db.ExecuteAsync(@"
INSERT INTO ECP_Configuracion_Bitacora (Usuario, Accion, Detalle, IP)
VALUES (@yo, 'AppChofer_Habilitar',
        @yo + ' habilitó App Chofer (operador ' + CAST(@op AS varchar(20)) + ')',
        'web');
UPDATE ECP_Configuracion_Usuario SET Empresa = @e, OperadorId = @op
WHERE ID = @id",
            new { id, e = empresa, op = operadorId, yo },
            transaction: tx);

    /// <summary>
    /// Lists every AppChofer user ID linked to the operator, whatever its status.
    /// </summary>
    public static async Task<List<int>> UsuariosDelOperadorAsync(
        IDbConnection db, string empresa, int operadorId)
    {
        var rows = await db.QueryAsync<int>(
            "SELECT ID FROM ECP_Configuracion_Usuario WHERE Empresa = @e " +
            "AND OperadorId = @op AND Rol = 'AppChofer'",
            new { e = empresa, op = operadorId });
        return rows.ToList();
    }

    /// <summary>
    /// Runs without a transaction. Only an account whose role matches the given one is set to Baja.
    /// </summary>
    public static Task RevocarAccesoAsync(IDbConnection db, int id, string rol, string yo) =>
        db.ExecuteAsync(@"
UPDATE ECP_Configuracion_DispositivoApp
SET Revocado = 1, RevocadoPor = @yo, FechaRevocacion = GETDATE()
WHERE UsuarioId = @id AND Revocado = 0;
UPDATE ECP_Configuracion_Usuario SET Estatus = 'Baja'
WHERE ID = @id AND Rol = @r;",
            new { id, r = rol, yo });
}
