/*
 * Backs mobile sign-in against SQL Server through Dapper: account existence and login-row lookups,
 * a best-effort audit write, security-stamp creation, and device-session registration and logout.
 * Every method works on an IDbConnection the caller supplies and never opens or disposes it.
 * CrearDispositivoAsync is the only method that groups statements: its deactivate, upsert and
 * prune steps share one transaction. Logout matches a session by its id and by the username
 * snapshot written when the session was created.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/*Autenticación portatil /api/movil/*/
public static class MovilAuthDatos
{
    /*¿Existe la cuenta (y no está borrada)?*/
    public static async Task<bool> ExisteUsuarioAsync(IDbConnection db, string usuario)
        => await db.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM WCE.cfgUsuarios_Datos WHERE gc_usuario = @u AND gc_borrado = 0",
            new { u = usuario }) > 0;

    /*Fila de autenticación de una cuenta vigente (null si no existe).*/
    public static Task<CuentaLoginMovil?> CuentaAsync(IDbConnection db, string usuario)
        => db.QueryFirstOrDefaultAsync<CuentaLoginMovil>("""
            SELECT U.gi_usuario AS Uid, U.gc_claveHash AS Hash, U.gc_usuario AS Usuario,
                   U.gc_nombres AS Nombres, U.gi_rol AS Rol, U.gi_empleadoId AS Emp,
                   U.gb_bloqueado AS Bloq, U.gf_bloqueadoHasta AS BloqHasta,
                   U.gi_intentosFallidos AS Intentos, E.gc_nombres AS EmpNombre,
                   ISNULL(E.gc_rutaFoto,'') AS EmpFoto,
                   ISNULL(E.gc_cargo,'') AS Cargo, ISNULL(E.gc_area,'') AS Area,
                   ISNULL(E.gc_contrato,'') AS Contrato,
                   ISNULL(CONVERT(varchar(10), E.gf_finContrato, 23), '') AS FinContrato,
                   (CASE WHEN B.gi_baseId IS NULL OR B.gc_cnnStr IS NULL THEN 0 ELSE 1 END) AS BaseOk,
                   ISNULL(E.gc_codigoEmpleado,'000') AS CodEmp,
                   ISNULL(CONVERT(varchar(10), E.gf_fechaIngreso, 23), '') AS FechaIng
            FROM WCE.cfgUsuarios_Datos U
            LEFT JOIN WCE.cfgUsuariosEmpleado_Datos E ON E.gi_usuarioId = U.gi_usuario
            LEFT JOIN WCE.cfgBasesDatos_Datos B ON B.gi_baseId = U.gi_baseId AND B.gb_borrado = 0
            WHERE U.gc_usuario = @u AND U.gc_borrado = 0
            """, new { u = usuario });

    /*Rastro del evento de auth; jamás propaga el fallo (best-effort).*/
    public static async Task AuditarAsync(IDbConnection db, string usuario,
                                          string accion, string detalle, string ip)
    {
        // The empty catch swallows every exception, so a missing procedure or dropped connection
        // never turns a login outcome into an error.
        try
        {
            await db.ExecuteAsync("EXEC WCE.cfgAuditoria_Guardar_sp @u, @a, @d, @ip",
                new { u = AppLogger.FixIp(usuario), a = accion, d = detalle, ip });
        }
        catch
        {
            /*Nunca afecta el flujo de autenticación*/
        }
    }

    /*Garantiza un SecurityStamp: crea uno si está vacío y lo devuelve.*/
    public static async Task<string> AsegurarSecurityStampAsync(IDbConnection db, int idUsuario)
    {
        // The procedure runs first so the SELECT reads a stamp that exists; if no row matches, the
        // scalar is null and an empty string is returned.
        await db.ExecuteAsync("EXEC WCE.cfgUsuarios_AsegurarStamp_sp @id",
            new { id = idUsuario });
        return await db.ExecuteScalarAsync<string>(
            "SELECT ISNULL(gc_securityStamp,'') FROM WCE.cfgUsuarios_Datos WHERE gi_usuario = @id",
            new { id = idUsuario }) ?? "";
    }

    /*Alta del dispositivo tras login OK + poda >N, todo dentro de una transacción.*/
    public static async Task<int> CrearDispositivoAsync(IDbConnection db, int idUsuario,
        string usuario, string tokenHash, string secStamp, string modelo,
        string appVersion, string uid, string ip, int max)
    {
        // BeginTransaction needs an already open connection; each command below receives tx, and
        // disposal without Commit rolls all three steps back.
        using var tx = db.BeginTransaction();
        // An empty uid skips this step; otherwise every active session of this user on that device
        // is marked inactive with reason uid_reuso, and the MERGE below may reactivate the matched
        // row.
        if (uid.Length > 0)
            await db.ExecuteAsync("""
                UPDATE WCE.cfgMovilSesiones
                   SET gb_activa = 0, gf_revocada = GETUTCDATE(), gc_motivo = @m
                 WHERE gi_usuarioMovil = @id AND gb_activa = 1 AND gc_uidDispositivo = @uid
                """, new { id = idUsuario, uid, u = usuario, m = "uid_reuso" }, tx);
        // Updates the row for this user and device or inserts a new active one; OUTPUT returns the
        // inserted id, falling back to the deleted one. An empty uid is sent as SQL NULL.
        int id = await db.ExecuteScalarAsync<int>("""
            MERGE WCE.cfgMovilSesiones AS t
            USING (SELECT CAST(@uid AS sql_variant) AS uuid_cmp) AS s
               ON t.gi_usuarioMovil = @id
              AND (t.gc_uidDispositivo = s.uuid_cmp OR (t.gc_uidDispositivo IS NULL AND s.uuid_cmp IS NULL))
            WHEN MATCHED THEN UPDATE SET
                 gc_usuarioSnapshot = @u, gc_stampUsado = @st,
                 gc_refreshHash = @h, gc_modelo = @mod, gc_appVersion = @ver,
                 gb_activa = 1, gf_ultimoLogin = GETUTCDATE(), gc_ipUltima = @ip
            WHEN NOT MATCHED THEN INSERT (gi_usuarioMovil, gc_usuarioSnapshot, gc_stampUsado, gc_refreshHash,
                 gc_modelo, gc_appVersion, gc_uidDispositivo, gb_activa, gf_creado, gf_ultimoLogin, gc_ipUltima)
                 VALUES (@id, @u, @st, @h, @mod, @ver, @uid, 1, GETUTCDATE(), GETUTCDATE(), @ip)
            OUTPUT ISNULL(inserted.gi_sesionMovil, deleted.gi_sesionMovil);
            """, new
        {
            id = idUsuario, u = usuario, h = tokenHash, st = secStamp, mod = modelo, ver = appVersion,
            uid = uid.Length > 0 ? uid : null, ip
        }, tx);
        // Pruning runs after the upsert in the same transaction, so the procedure sees the session
        // just written.
        await db.ExecuteAsync("EXEC WCE.cfgMovilSesiones_PodarSlot_sp @id, @max, @m",
            new { id = idUsuario, max, m = "refresh_inactivo" }, tx);
        // Reached only when all three steps succeeded; the returned id comes from the MERGE.
        tx.Commit();
        return id;
    }

    /*Cierre lógico (logout).*/
    public static Task CerrarSesionAsync(IDbConnection db, int dispositivoId, string usuario)
        => db.ExecuteAsync("""
            UPDATE WCE.cfgMovilSesiones SET gb_activa = 0, gc_motivo = @m
             WHERE gi_sesionMovil = @id AND gc_usuarioSnapshot = @u AND gb_activa = 1
            """, new { id = dispositivoId, u = usuario, m = "logout" });
}
