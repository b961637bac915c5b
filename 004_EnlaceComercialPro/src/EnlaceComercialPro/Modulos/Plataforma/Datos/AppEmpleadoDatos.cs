/*
 * Reads and writes employee mobile-app accounts in capa_plataforma.app_empleado_cuenta and their
 * users in capa_negocio.usuario_usuario, using Dapper on a connection the caller supplies. The
 * methods that take an IDbTransaction never open, commit or roll it back, so the caller's commit
 * decides whether a new user, its account link or a reactivation is kept together. AuditarAsync
 * and the read queries run outside any transaction. Registered phones live in device_vinculado and
 * are listed or removed per user.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>Acceso a datos de la app móvil del empleado, sobre la conexión central dinámica.</summary>
public static class AppEmpleadoDatos
{
    /// <summary>
    /// True only when the scalar is exactly 1; 0 or any other value gives false. If the query
    /// fails, reading t.Result throws, so the continuation task faults instead of returning false.
    /// </summary>
    public static Task<bool> DisponibleAsync(IDbConnection central)
        => central.ExecuteScalarAsync<int>("SELECT app_empleado_disponible();").ContinueWith(t => t.Result == 1);

    /// <summary>
    /// Dapper fills value tuples by column position, not by alias, so the selected column order
    /// must match the tuple order. When no row matches, the result is the default tuple:
    /// ExpedienteId 0, both flags false, Intentos 0 and BloqueadoHasta null.
    /// </summary>
    public static Task<(int ExpedienteId, bool Activo, bool Habilitado, int Intentos, DateTime? BloqueadoHasta)>
        EstadoAsync(IDbConnection central, string empresa, int expedienteId)
        => central.QueryFirstOrDefaultAsync<(int, bool, bool, int, DateTime?)>(
            "SELECT expediente_id AS \"ExpedienteId\", activo AS \"Activo\", habilitado AS \"Habilitado\"," +
            " intentos_fallidos AS \"Intentos\", bloqueado_hasta AS \"BloqueadoHasta\"" +
            " FROM capa_plataforma.app_empleado_cuenta WHERE empresa = @e AND expediente_id = @x LIMIT 1;",
            new { e = empresa, x = expedienteId });

    /// <summary>
    /// Counts an expediente only if it has an active account that is not currently locked. A null
    /// lock time or one already past both qualify, while a lock time equal to now() still excludes
    /// it. DISTINCT plus ToHashSet collapse several accounts on the same expediente into one id.
    /// </summary>
    public static async Task<HashSet<int>> ExpedientesConAppAsync(IDbConnection central, string empresa)
        => (await central.QueryAsync<int>(@"
            SELECT DISTINCT expediente_id AS ""Id""
            FROM capa_plataforma.app_empleado_cuenta
            WHERE empresa = @e AND activo = 1
              AND (bloqueado_hasta IS NULL OR bloqueado_hasta < now());",
            new { e = empresa })).ToHashSet();

    /// <summary>Usuario Lorranor ya ligado a otro expediente (obliga a transacción compartida).</summary>
    public static Task<(int Id, string Usuario, bool Existe)> UsuarioAsync(IDbConnection central, string usuario, IDbTransaction tx)
        => central.QueryFirstOrDefaultAsync<(int Id, string Usuario, bool Existe)>("""
            SELECT id_usuario AS "Id", usuario AS "Usuario", TRUE AS "Existe"
            FROM capa_negocio.usuario_usuario WHERE lower(usuario) = lower(@u) LIMIT 1;
            """, new { u = usuario }, tx);

    /// <summary>Expediente al que pertenece un usuario, si lo hay.</summary>
    public static Task<(string Empresa, int ExpedienteId)> LigaAsync(IDbConnection central, int idUsuario, IDbTransaction tx)
        => central.QueryFirstOrDefaultAsync<(string, int)>(
            "SELECT empresa AS \"Empresa\", expediente_id AS \"ExpedienteId\"" +
            " FROM capa_plataforma.app_empleado_cuenta WHERE id_usuario = @id LIMIT 1;",
            new { id = idUsuario }, tx);

    /// <summary>Reactivación por recontratación (decisión 2026-07-17): el usuario ligado del
    /// pariente estaba de baja por RH. Conserva su id_usuario y su liga original.</summary>
    public static async Task ReactivarAsync(IDbConnection central, IDbTransaction tx, int idUsuario,
        string hashPin, string nombre, string quien)
    {
        // Restores the user row first: new PIN hash, new name and activo TRUE. The id_usuario
        // stays the same, so existing references to this user keep pointing at it.
        await central.ExecuteAsync("""
            UPDATE capa_negocio.usuario_usuario SET pin = @p, nombre = @n, activo = TRUE
            WHERE id_usuario = @id
            """, new { id = idUsuario, p = hashPin, n = nombre }, tx);
        // Matches every account row for this id_usuario in any empresa and leaves empresa and
        // expediente_id untouched, which keeps the original link. Clearing intentos_fallidos and
        // bloqueado_hasta means an earlier lockout does not carry over. Both updates share tx, so
        // a rollback undoes them together.
        await central.ExecuteAsync("""
            UPDATE capa_plataforma.app_empleado_cuenta SET activo = 1, habilitado = 1, intentos_fallidos = 0,
                   bloqueado_hasta = NULL, motivo_audit = 'reactivacion por recontratacion',
                   modificado_por = @yo, modificado_en = now()
            WHERE id_usuario = @id
            """, new { id = idUsuario, yo = quien }, tx);
    }

    /// <summary>Crea el usuario Lorranor del empleado (id_empleado nulo, acceso solo por app).</summary>
    public static Task<int> CrearUsuarioAsync(IDbConnection central, IDbTransaction tx,
        string usuario, string hashPin, string nombre, string rol, string empresa)
        => central.ExecuteScalarAsync<int>("""
            INSERT INTO capa_negocio.usuario_usuario
                (usuario, pin, nombre, id_empleado, rol, activo, permisos,
                 clasificacion, puesto, departamento, interfaz, acceso_por)
            VALUES (@u, @p, @n, NULL, @r, TRUE, '{}',
                    'Operativo', 'APP MÓVIL', 'ATENCIÓN A CLIENTES', 'Limitada', @e)
            RETURNING id_usuario;
            """, new { u = usuario, p = hashPin, n = nombre, r = rol, e = empresa }, tx);

    /// <summary>
    /// Inserts an active link row; habilitado, intentos_fallidos and bloqueado_hasta are not set
    /// here, so they take the table's defaults. It accepts the same tx as CrearUsuarioAsync, so a
    /// new user and its link can be committed or rolled back as one unit.
    /// </summary>
    public static Task LigarAsync(IDbConnection central, IDbTransaction tx, int idUsuario, string empresa, int expedienteId, string quien)
        => central.ExecuteAsync("""
            INSERT INTO capa_plataforma.app_empleado_cuenta
                (id_usuario, empresa, expediente_id, activo, modificado_por)
            VALUES (@id, @e, @x, 1, @yo);
            """, new { id = idUsuario, e = empresa, x = expedienteId, yo = quien }, tx);

    /// <summary>Auditoría fuera de la transacción principal (insertar_auditoria tiene su propia transacción).</summary>
    public static Task AuditarAsync(IDbConnection central, string usuario, string accion, string detalle, string ip)
        => central.ExecuteAsync("""
            SELECT prc_insertar_auditoria(
                p_usuario => @u,
                p_accion => @a,
                p_tabla => 'app_empleado_cuenta',
                p_detalle => @d,
                p_ip_maquina => @ip,
                p_nivel => 'Info',
                p_categoria => 'Usuarios',
                p_subcategoria => 'App');
            """, new { u = usuario, a = accion, d = detalle, ip });

    /// <summary>Ids de usuario Lorranor ligados a un expediente (para revocar sesiones al dar de baja).</summary>
    public static async Task<List<int>> UsuariosDeExpedienteAsync(IDbConnection central, string empresa, int expedienteId)
        => (await central.QueryAsync<int>(@"
            SELECT id_usuario AS ""Id"" FROM capa_plataforma.app_empleado_cuenta
            WHERE empresa = @e AND expediente_id = @x",
            new { e = empresa, x = expedienteId })).ToList();

    /// <summary>Estado de la cuenta (vista, sin PIN).</summary>
    public static Task<Cuenta?> CuentaAsync(IDbConnection central, string empresa, int expedienteId)
        => central.QueryFirstOrDefaultAsync<Cuenta>(@"
            SELECT u.id_usuario AS ""IdUsuario"", u.usuario AS ""Usuario"",
                   (c.activo = 1) AS ""Activo"", c.habilitado = 1 AS ""Habilitado"",
                   c.bloqueado_hasta AS ""BloqueadoHasta"", c.creado_en AS ""Creada""
            FROM capa_plataforma.app_empleado_cuenta c
            JOIN capa_negocio.usuario_usuario u ON u.id_usuario = c.id_usuario
            WHERE c.empresa = @e AND c.expediente_id = @x", new { e = empresa, x = expedienteId });

    /// <summary>
    /// Read-only view of an account joined to its user, with no PIN. CuentaAsync returns null when
    /// the empresa and expediente have no account row.
    /// </summary>
    public sealed class Cuenta
    {
        public int IdUsuario { get; set; }
        /// <summary>
        /// Starts as an empty string so it is never null when Dapper builds the object.
        /// </summary>
        public string Usuario { get; set; } = "";
        /// <summary>
        /// Computed in SQL as c.activo = 1, so a stored value other than 1 reads as false.
        /// </summary>
        public bool Activo { get; set; }
        public bool Habilitado { get; set; }
        /// <summary>
        /// Null means no lock. A past time is also effectively unlocked, as ExpedientesConAppAsync
        /// treats it.
        /// </summary>
        public DateTime? BloqueadoHasta { get; set; }
        public DateTime? Creada { get; set; }
    }

    /// <summary>Celulares registrados de un usuario.</summary>
    public static async Task<List<Celular>> CelularesAsync(IDbConnection central, int idUsuario)
        => (await central.QueryAsync<Celular>(@"
            SELECT id AS ""Id"", modelo AS ""Modelo"", app_version AS ""AppVersion"",
                   creado_en AS ""CreadoEn"", ultimo_uso AS ""UltimoUso""
            FROM capa_plataforma.device_vinculado WHERE id_usuario = @id ORDER BY creado_en;",
            new { id = idUsuario })).ToList();

    /// <summary>Quita un celular. Devuelve filas borradas (0 si ese celular no es del usuario).</summary>
    public static Task<int> QuitarCelularAsync(IDbConnection central, int idUsuario, int dispositivoId, string quien)
        => central.ExecuteAsync("""
            DELETE FROM capa_plataforma.device_vinculado WHERE id = @d AND id_usuario = @id;
            """, new { d = dispositivoId, id = idUsuario, yo = quien });

    /// <summary>
    /// One registered phone from device_vinculado. CelularesAsync returns these oldest first,
    /// ordered by creado_en.
    /// </summary>
    public sealed class Celular
    {
        /// <summary>
        /// The id that QuitarCelularAsync expects as dispositivoId; the delete also requires the
        /// same id_usuario, so another user's phone is never removed.
        /// </summary>
        public int Id { get; set; }
        /// <summary>
        /// Nullable because the model may not have been recorded.
        /// </summary>
        public string? Modelo { get; set; }
        public string? AppVersion { get; set; }
        public DateTime CreadoEn { get; set; }
        /// <summary>
        /// Null when the column is null.
        /// </summary>
        public DateTime? UltimoUso { get; set; }
    }

    /// <summary>Cuentas de app activas con un rol dado.</summary>
    /// <param name="tx">Transacción opcional en la que se hace el conteo.</param>
    public static Task<int> CuentasActivasAsync(IDbConnection central, string rolEmpleado, IDbTransaction? tx = null)
        => central.ExecuteScalarAsync<int>("""
            SELECT COUNT(*) FROM capa_plataforma.app_empleado_cuenta
            WHERE rol_empleado = @r AND activo = 1;
            """, new { r = rolEmpleado }, tx);

    /// <summary>Rol comercial de un usuario Lorranor ya existente. Se busca por id si lo hay,
    /// si no por nombre de usuario.</summary>
    public static Task<string?> RolDeAsync(IDbConnection central,
        int? idUsuario, string usuario)
        => central.ExecuteScalarAsync<string?>(idUsuario.HasValue
            ? """
              SELECT rol::text FROM capa_comercial.vnd_rol_app
              WHERE id_usuario = @id
              """
            : """
              SELECT r.rol::text FROM capa_comercial.vnd_rol_app r
              JOIN capa_negocio.usuario_usuario u
                ON u.id_usuario = r.id_usuario
              WHERE lower(trim(u.usuario)) = lower(@u)
              """, new { id = idUsuario ?? 0, u = (usuario ?? "").Trim() });

    public static Task RevocarAsync(IDbConnection central, int idUsuario,
        string rolEmpleado, string quien)
        => central.ExecuteAsync("""
            SELECT prc_insertar_auditoria(
              @yo, 'vnd_rol_externo01:vendedor', 'vnd_rol_app',
              'idUsuario='||@id||' rol='||@r, '0.0.0.0',
              'Info', 'Usuarios', 'Vendedores externos');
            """, new { id = idUsuario, r = rolEmpleado, yo = quien });
}
