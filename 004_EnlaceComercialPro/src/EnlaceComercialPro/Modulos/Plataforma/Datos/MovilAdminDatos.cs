/*
 * Static Dapper helpers that each run one SQL statement on a connection the caller supplies and
 * owns. The list queries feed the panel, and the update methods stamp the acting user (yo) into
 * audit columns. BitacoraAsync writes a separate log row for each action. Agent links are scoped
 * by empresa, so the same user can hold a different agent per empresa.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Repositorio para la administración de la app móvil (usuarios, dispositivos, bitácora,
/// agentes, inactivos). El token de un dispositivo nunca se expone por completo.
/// </summary>
public static class MovilAdminDatos
{
    /// <summary>
    /// An empty usuario is stored as NULL through NULLIF. Any exception is swallowed, so the caller
    /// never learns that the log insert failed.
    /// </summary>
    public static async Task BitacoraAsync(IDbConnection db, string usuario, string accion,
        string detalle, string ip)
    {
        try
        {
            await db.ExecuteAsync(@"INSERT INTO AppMovilBitacora (IdUsuarioApp, Accion, Detalle, Ip)
VALUES (NULLIF(@u,''), @a, @d, @ip);",
                new { u = usuario, a = accion, d = detalle, ip });
        }
        catch { /* la bitácora nunca debe romper la operación */ }
    }

    /// <summary>
    /// Estatus is computed in SQL from the last login, the last location and the service state
    /// against GETDATE() and diasInactividad. The empresa filter sits in the ON clause, so users
    /// without a link for that empresa still appear with null agent columns.
    /// </summary>
    public static Task<IEnumerable<UsuarioAppFila>> UsuariosAsync(IDbConnection db,
        string empresa, int diasInactividad) => db.QueryAsync<UsuarioAppFila>(@"SELECT u.IdUsuarioApp, u.Usuario, u.Habilitado, u.RadioMetros, u.EstadoServicio,
  u.UltimoInicio, u.UltimaUbicacionAt, u.UltimaIp, u.Version,
  dbo.fn_AppMovilEstatus(u.UltimoInicio, u.UltimaUbicacionAt, u.EstadoServicio,
      GETDATE(), @dias) AS Estatus,
  a.ContactId AS AgenteId, a.Nombre AS AgenteNombre
FROM AppMovilUsuario u
LEFT JOIN AppMovilUsuarioAgente a
  ON a.IdUsuarioApp = u.IdUsuarioApp AND a.Empresa = @e
ORDER BY u.Usuario;",
        new { e = empresa, dias = diasInactividad });

    public static async Task<List<AgenteCartera>> AgentesAsync(IDbConnection db)
    {
        // Vendedor trae AgenteNombre ya compuesto. Si la vista cambia, la BD
        // lo reporta al primer uso (falla visible, no datos corruptos).
        var r = await db.QueryAsync(
            @"SELECT v.AgenteId, v.AgenteNombre,
  (SELECT COUNT(*) FROM dbo.MovimientoCliente c WHERE c.AgenteId = v.AgenteId
     AND c.DireccionLatitud IS NOT NULL AND c.DireccionLongitud <> 0) AS Clientes
FROM dbo.Vendedor v ORDER BY v.AgenteNombre;");
        // The dynamic values are cast to object so that the object overloads of Convert are
        // chosen. A null AgenteNombre becomes an empty string.
        return r.Select(a => new AgenteCartera(Convert.ToInt64((object)a.AgenteId),
            (string)(a.AgenteNombre ?? ""), Convert.ToInt32((object)a.Clientes))).ToList();
    }

    /// <summary>
    /// Counts located clients whose AgenteId is NULL or 0, because NULLIF turns 0 into NULL. An
    /// AgenteId of 0 is counted, while 7 is not.
    /// </summary>
    public static Task<int> ClientesSinAgenteAsync(IDbConnection db) =>
        db.ExecuteScalarAsync<int>(@"SELECT COUNT(*) FROM dbo.MovimientoCliente
WHERE DireccionLatitud IS NOT NULL AND DireccionLongitud <> 0
  AND NULLIF(AgenteId,0) IS NULL;");

    /// <summary>
    /// Yields null when no agent has that id.
    /// </summary>
    public static Task<string?> NombreAgenteAsync(IDbConnection db, long contactId) =>
        db.QueryFirstOrDefaultAsync<string>(
            "SELECT AgenteNombre FROM dbo.Vendedor WHERE AgenteId = @c;", new { c = contactId });

    public static Task<string?> UsuarioAsync(IDbConnection db, int idUsuario) =>
        db.QueryFirstOrDefaultAsync<string>(
            "SELECT Usuario FROM AppMovilUsuario WHERE IdUsuarioApp = @id;",
            new { id = idUsuario });

    /// <summary>
    /// An unknown id updates no rows and raises no error. The timestamp is UTC.
    /// </summary>
    public static Task HabilitarAsync(IDbConnection db, int idUsuario, bool habilitado, string yo) =>
        db.ExecuteAsync(@"UPDATE AppMovilUsuario SET Habilitado = @h, ActualizadoPor = @yo,
  ActualizadoAt = SYSUTCDATETIME() WHERE IdUsuarioApp = @id;",
            new { id = idUsuario, h = habilitado, yo });

    /// <summary>
    /// Only ACTIVO tokens change, and the result is the affected count. For example, two active
    /// tokens and one revoked token return 2. COALESCE keeps any earlier reason.
    /// </summary>
    public static Task<int> RevocarDelUsuarioAsync(IDbConnection db, int idUsuario, string yo) =>
        db.ExecuteAsync(@"UPDATE AppMovilDispositivo SET EstadoToken = 'REVOCADO',
  RevocadoPor = @yo, RevocadoAt = SYSUTCDATETIME(),
  MotivoRevocacion = COALESCE(MotivoRevocacion, @m)
WHERE IdUsuarioApp = @id AND EstadoToken = 'ACTIVO';",
            new { id = idUsuario, yo, m = "revocado desde el panel" });

    /// <summary>
    /// MERGE keyed on user and empresa keeps at most one link per pair. Re-linking reactivates the
    /// link and clears MotivoSuspension and FechaBaja.
    /// </summary>
    public static Task LigarAgenteAsync(IDbConnection db, int idUsuario, string empresa,
        long agenteId, string nombre, string yo) =>
        db.ExecuteAsync(@"MERGE AppMovilUsuarioAgente AS target
USING (SELECT @id AS IdUsuarioApp, @e AS Empresa) AS src
   ON target.IdUsuarioApp = src.IdUsuarioApp AND target.Empresa = src.Empresa
WHEN MATCHED THEN UPDATE SET ContactId = @c, Nombre = @n, Estatus = 'ACTIVO',
  MotivoSuspension = NULL, FechaBaja = NULL, UltimaRevision = GETDATE()
WHEN NOT MATCHED THEN INSERT (IdUsuarioApp, Empresa, ContactId, Nombre, Estatus, UltimaRevision)
  VALUES (@id, @e, @c, @n, 'ACTIVO', GETDATE());",
            new { id = idUsuario, e = empresa, c = agenteId, n = nombre, yo });

    /// <summary>
    /// Removes only the link for that empresa. Links in other empresas stay.
    /// </summary>
    public static Task QuitarAgenteAsync(IDbConnection db, int idUsuario, string empresa) =>
        db.ExecuteAsync(@"DELETE FROM AppMovilUsuarioAgente
WHERE IdUsuarioApp = @id AND Empresa = @e;", new { id = idUsuario, e = empresa });

    /// <summary>
    /// The most recently used device is listed first.
    /// </summary>
    public static Task<IEnumerable<DispositivoAppFila>> DispositivosAsync(IDbConnection db, int idUsuario) =>
        db.QueryAsync<DispositivoAppFila>(@"SELECT d.IdDispositivo, d.Marca, d.Modelo, d.AndroidSdk, d.Fabricante,
  d.EstadoToken, d.RevocadoAt, d.RevocadoPor, d.MotivoRevocacion, d.Primero, d.UltimoAcceso
FROM AppMovilDispositivo d
WHERE d.IdUsuarioApp = @id
ORDER BY d.UltimoAcceso DESC;", new { id = idUsuario });

    /// <summary>Marca y modelo de un dispositivo, para el mensaje de revocación.</summary>
    public static async Task<(string Marca, string Modelo)?> DispositivoAsync(IDbConnection db, int id)
    {
        // Reads a dynamic row and returns null when the device does not exist.
        var r = await db.QueryFirstOrDefaultAsync(
            "SELECT Marca, Modelo FROM AppMovilDispositivo WHERE IdDispositivo = @id;", new { id });
        return r == null ? null : ((string)r.Marca, (string)r.Modelo);
    }

    /// <summary>
    /// Unlike RevocarDelUsuarioAsync, there is no EstadoToken filter. An already revoked device
    /// gets new RevocadoPor and RevocadoAt values, while its reason is kept.
    /// </summary>
    public static Task RevocarAsync(IDbConnection db, int id, string yo) =>
        db.ExecuteAsync(@"UPDATE AppMovilDispositivo
SET EstadoToken = 'REVOCADO', RevocadoPor = @yo, RevocadoAt = SYSUTCDATETIME(),
    MotivoRevocacion = COALESCE(MotivoRevocacion, @m)
WHERE IdDispositivo = @id;", new { id, yo, m = "revocado desde el panel" });
}
