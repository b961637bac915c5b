/*
 * Keeps an in-memory snapshot of one SQL Server table of companies per system and answers status,
 * quota and payroll portal-link questions from it; the snapshot is rebuilt at most every 15
 * seconds. Writes (Cambiar, FijarBasePortal, Sembrar) go straight to the table through Dapper and
 * then call Invalidar, which drops the snapshot and reloads it at once so later reads see the
 * change. Methods that touch the table create or migrate it first through Asegurar. The cache
 * refresh only does so when the table already exists. With no connection string, reads return
 * empty or null values and Cambiar and FijarBasePortal throw. A separate static helper asks the
 * tax authority's verification web service for an invoice's status.
 */
using Dapper;
using EnlaceComercialPro.Models;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using EnlaceSuite.Shared;

namespace EnlaceComercialPro.Services.Maestra;

/// <summary>
/// El <b>Catálogo de Empresas</b> de la Licencia Maestra: el registro de las empresas de cada
/// sistema (Comercial, Nómina, Contabilidad) y si están <b>Activas</b> o <b>Inactivas</b>. Una empresa
/// <b>Inactiva</b> conserva sus datos pero NO consume de la cuota de la licencia: sólo las
/// <b>Activas</b> cuentan contra el límite de empresas que permite la licencia.
///
/// <para>Para <b>Nómina</b> guarda además la base del portal ligada a cada empresa, y la resuelve en
/// ambos sentidos (empresa → base del portal y base del portal → empresa).</para>
///
/// <para>Tabla propia en la BD Maestra (<c>dbo.MaestraEmpresas</c>).</para>
/// </summary>
public sealed class CentroEmpresas
{
    /// <summary>
    /// Values stored in the Sistema column. The cache keys on them case-insensitively, but the
    /// payroll portal maps are built with an exact, case-sensitive comparison against Nomina.
    /// </summary>
    public const string Comercial = "COMERCIAL";
    public const string Nomina = "NOMINA";
    public const string Contabilidad = "CONTABILIDAD";

    /// <summary>Instancia viva, para acceder desde pantallas/consolas estáticas.</summary>
    public static CentroEmpresas? Instancia { get; private set; }

    /// <summary>
    /// Supplies the "Default" connection string, read again each time a connection is opened.
    /// </summary>
    private readonly IConfiguration _cfg;
    private readonly ILogger<CentroEmpresas> _log;

    /// <summary>
    /// Cache lifetime in seconds. A snapshot older than this is reread on the next query.
    /// </summary>
    private const double _segCacheTTL = 15;
    /// <summary>
    /// System → database → status snapshot. Null means "reload on next access". The field is
    /// swapped as a whole and never mutated after it is published.
    /// </summary>
    private volatile Dictionary<string, Dictionary<string, string>>? _cache;
    private DateTime _cacheCuando = DateTime.MinValue;
    private readonly object _cacheLock = new();
    /// <summary>
    /// Set once the column and index migration has run, so later Asegurar calls only repeat the
    /// cheap CREATE TABLE check.
    /// </summary>
    private volatile bool _esquemaListo;
    /// <summary>
    /// Payroll database → portal database, and the inverse map below. Both are replaced as whole
    /// dictionaries only after a read that succeeds.
    /// </summary>
    private volatile Dictionary<string, string> _basePortal = new(StringComparer.OrdinalIgnoreCase);
    private volatile Dictionary<string, string> _empresaPorBasePortal = new(StringComparer.OrdinalIgnoreCase);

    /// <summary>Una entrada del catálogo: una empresa de un sistema y su estado.</summary>
    public sealed class Fila
    {
        public string Sistema { get; set; } = "";
        public string BaseDatos { get; set; } = "";
        /// <summary>Opcional: nombre comercial de la empresa (null si aún no se conoce).</summary>
        public string? Nombre { get; set; }
        /// <summary>Opcional: RFC de la empresa (null si no se conoce).</summary>
        public string? Rfc { get; set; }
        public string Estado { get; set; } = "";
        /// <summary>Cuándo se marcó Activa (null para las Inactivas).</summary>
        public DateTime? FechaActivacion { get; set; }
        /// <summary>Qué usuario la marcó Activa.</summary>
        public string? ActivadaPor { get; set; }
        /// <summary>El último cambio de estado de la empresa (null si nunca se ha movido).</summary>
        public DateTime? FechaCambio { get; set; }
        public string? CambiadaPor { get; set; }
        /// <summary>El último error que un servicio anotó de la empresa (null si no ha fallado).</summary>
        public string? UltimoError { get; set; }
    }

    /// <summary>
    /// Registers itself in Instancia. The most recently constructed instance is the one static
    /// callers see.
    /// </summary>
    public CentroEmpresas(IConfiguration cfg, ILogger<CentroEmpresas> log)
    {
        _cfg = cfg;
        _log = log;
        Instancia = this;
    }

    /// <summary>
    /// Returns an unopened connection, or null when the connection string is missing or blank.
    /// Dapper opens it for each call.
    /// </summary>
    private SqlConnection? Abrir()
    {
        var cs = _cfg.GetConnectionString("Default") ?? "";
        if (string.IsNullOrWhiteSpace(cs)) return null;
        return new SqlConnection(cs);
    }

    /// <summary>Crea la tabla cuando aún no existe. Idempotente.</summary>
    public void Asegurar() { using var c = Abrir(); if (c is null) return; Asegurar(c); }

    /// <summary>
    /// CREATE TABLE runs on every call. The ALTERs and the index run only until _esquemaListo is
    /// set, and a failure to create the index is swallowed so that the flag is still set.
    /// </summary>
    private void Asegurar(SqlConnection c)
    {
        c.Execute(@"IF OBJECT_ID('dbo.MaestraEmpresas') IS NULL
                    CREATE TABLE dbo.MaestraEmpresas (
                        Sistema         NVARCHAR(20)  NOT NULL,
                        BaseDatos       NVARCHAR(128) NOT NULL,
                        Nombre          NVARCHAR(200) NULL,
                        Rfc             NVARCHAR(13)  NULL,
                        Estado          NVARCHAR(20)  NOT NULL,
                        FechaActivacion DATETIME2     NULL,
                        ActivadaPor     NVARCHAR(100) NULL,
                        FechaCambio     DATETIME2     NULL,
                        CambiadaPor     NVARCHAR(100) NULL,
                        UltimoError     NVARCHAR(200) NULL,
                        CONSTRAINT PK_MaestraEmpresas PRIMARY KEY (Sistema, BaseDatos))");
        if (_esquemaListo) return;
        c.Execute(@"IF COL_LENGTH('dbo.MaestraEmpresas', 'BaseSistema') IS NULL
                        ALTER TABLE dbo.MaestraEmpresas ADD BaseSistema NVARCHAR(128) NULL;
                    IF COL_LENGTH('dbo.MaestraEmpresas', 'BaseMaestraEnlaceDesde') IS NULL
                        ALTER TABLE dbo.MaestraEmpresas ADD BaseMaestraEnlaceDesde DATETIME2 NULL;
                    IF COL_LENGTH('dbo.MaestraEmpresas', 'FechaErrorMotor') IS NULL
                        ALTER TABLE dbo.MaestraEmpresas ADD FechaErrorMotor DATETIME2 NULL;");
        try
        {
            c.Execute(@"IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE name = 'IX_MaestraEmpresas_BaseSistema'
                                         AND object_id = OBJECT_ID('dbo.MaestraEmpresas'))
                        CREATE INDEX IX_MaestraEmpresas_BaseSistema ON dbo.MaestraEmpresas (BaseSistema)");
        }
        catch { }
        _esquemaListo = true;
    }

    /// <summary>La base del portal ligada a esta empresa de Nómina; <c>null</c> si no tiene.</summary>
    public string? BasePortal(string db)
    {
        // A cache read failure keeps the previous maps, so a brief outage still resolves the last
        // known link.
        ActualizarCache();
        return _basePortal.TryGetValue(db, out var basePortal) ? basePortal : null;
    }

    /// <summary>La empresa de Nómina ligada a esta base del portal; <c>null</c> si ninguna.</summary>
    public string? EmpresaDeBasePortal(string basePortal)
    {
        // Blank input returns null before touching the cache or the database.
        if (string.IsNullOrWhiteSpace(basePortal)) return null;
        ActualizarCache();
        return _empresaPorBasePortal.TryGetValue(basePortal, out var db) ? db : null;
    }

    /// <summary>Fija la base del portal de una empresa de Nómina ya registrada en el catálogo.</summary>
    public void FijarBasePortal(string db, string basePortal, string usuario)
    {
        // Unlike the read methods, this throws when no connection is configured, so callers must
        // handle the failure.
        using var c = Abrir();
        if (c is null) throw new InvalidOperationException("No hay conexión configurada.");
        Asegurar(c);
        // An empty basePortal becomes NULL, which removes the link. The link time and the change
        // audit fields are both reset. Zero rows affected means the payroll company was never
        // registered.
        if (c.Execute(@"UPDATE dbo.MaestraEmpresas
                           SET BaseSistema = NULLIF(@b, ''), BaseMaestraEnlaceDesde = SYSUTCDATETIME(),
                               FechaCambio = SYSUTCDATETIME(), CambiadaPor = @u
                         WHERE Sistema=@s AND BaseDatos=@db",
                new { s = Nomina, db, b = basePortal, u = usuario }) == 0)
            throw new InvalidOperationException("La empresa no está registrada en el catálogo.");
        // Reloads the snapshot so BasePortal and EmpresaDeBasePortal see the new link at once.
        Invalidar();
    }

    /// <summary>Desde cuándo está ligada esta empresa de Nómina a su base del portal.</summary>
    public DateTime? BasePortalDesde(string db)
    {
        // A missing connection, an unregistered company or any database error all yield null.
        try
        {
            using var c = Abrir();
            return c is null ? null : c.ExecuteScalar<DateTime?>(
                "SELECT BaseMaestraEnlaceDesde FROM dbo.MaestraEmpresas WHERE Sistema=@s AND BaseDatos=@db",
                new { s = Nomina, db });
        }
        catch { return null; }
    }

    /// <summary>Lee el catálogo (sistema → base → estado) con caché breve, y regenera los mapas de bases
    /// del portal de Nómina.</summary>
    private Dictionary<string, Dictionary<string, string>> ActualizarCache()
    {
        // Fast path without the lock. The check is repeated inside the lock so only one thread
        // reloads while others wait and then reuse its result.
        if (_cache is { } actual && (DateTime.UtcNow - _cacheCuando).TotalSeconds < _segCacheTTL) return actual;
        lock (_cacheLock)
        {
            if (_cache is not null && (DateTime.UtcNow - _cacheCuando).TotalSeconds < _segCacheTTL) return _cache;

            var res = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);
            var comBase = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            var comInverso = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

            bool ok = false;
            try
            {
                using var c = Abrir();
                // The existence check runs first so a plain read never creates the table. If the
                // table is absent, the snapshot and the portal maps become empty but count as a
                // successful read.
                if (c is not null && c.ExecuteScalar<int?>(@"SELECT CASE WHEN OBJECT_ID('dbo.MaestraEmpresas') IS NULL THEN 0 ELSE 1 END") == 1)
                {
                    Asegurar(c);
                    var filas = c.Query<(string s, string d, string estado, string? baseSistema)>(
                        "SELECT Sistema, BaseDatos, Estado, BaseSistema FROM dbo.MaestraEmpresas");

                    foreach (var (s, d, estado, basePortal) in filas)
                    {
                        // Groups rows by system. A system with no rows has no key, which
                        // TieneRegistro, EsInactiva and HayActivas read as "not governed".
                        if (!res.TryGetValue(s, out var por)) res[s] = por = new(StringComparer.OrdinalIgnoreCase);
                        por[d] = estado;
                        // Whitespace-only portal values are skipped. If two payroll rows share a
                        // portal database, the inverse map keeps the row read last.
                        if (s == Nomina && !string.IsNullOrWhiteSpace(basePortal))
                        { comBase[d] = basePortal; comInverso[basePortal] = d; }
                    }

                }
                ok = true;
            }
            catch (Exception ex)
            {
                // On failure the empty snapshot below is still stored for the full lifetime. For
                // up to 15 seconds every system then looks uncatalogued and nothing reads as
                // Inactive.
                _log.LogDebug(ex, "Catálogo empresas: no se pudo leer la tabla — caché en blanco.");
            }

            // Los mapas de bases del portal sólo se reemplazan si la lectura terminó: un corte no
            // borra la última asignación conocida.
            if (ok) { _basePortal = comBase; _empresaPorBasePortal = comInverso; }

            _cache = res; _cacheCuando = DateTime.UtcNow;
            return res;
        }
    }

    /// <summary>Lee de nuevo el catálogo la próxima vez que se consulte.</summary>
    public void Invalidar()
    {
        // Clearing under the lock makes the reload below read the table again instead of returning
        // the old snapshot.
        lock (_cacheLock) { _cache = null; }
        ActualizarCache();
    }

    /// <summary>Anota el último error que un servicio reporta de una empresa.</summary>
    public void AnotarError(string sistema, string db, string error)
    {
        // Failures are only logged at debug level, so reporting an error never breaks the calling
        // service.
        try
        {
            using var c = Abrir();
            if (c is null) return;
            Asegurar();
            // Only updates an existing row, so an unregistered company is silently ignored. Text
            // is cut to 200 characters to fit the column; for example, 250 characters keep the
            // first 200.
            c.Execute(@"UPDATE dbo.MaestraEmpresas
                               SET UltimoError = @e, FechaErrorMotor = SYSUTCDATETIME()
                             WHERE Sistema=@s AND BaseDatos=@db",
                new { s = sistema, db, e = error is { Length: > 200 } ? error[..200] : error });
        }
        catch (Exception ex) { _log.LogDebug(ex, "Catálogo empresas: no se pudo anotar el error de {Db}.", db); }
    }

    /// <summary>El último error anotado por un servicio de <c>db</c> de <c>sistema</c>, o null si no ha fallado.</summary>
    public string? UltimoError(string sistema, string db)
    {
        // Reads straight from the table, bypassing the snapshot, so a newly recorded error shows
        // up without waiting for the cache.
        try
        {
            using var c = Abrir();
            return c is null ? null : c.ExecuteScalar<string?>(
                "SELECT UltimoError FROM dbo.MaestraEmpresas WHERE Sistema=@s AND BaseDatos=@db",
                new { s = sistema, db });
        }
        catch { return null; }
    }

    /// <summary>Si aún no hay marcas de un sistema nada se gobierna por aquí.</summary>
    public bool TieneRegistro(string sistema) => ActualizarCache().ContainsKey(sistema);

    /// <summary>¿Esta empresa está marcada Inactiva? En un sistema con catálogo, una base que no está
    /// registrada también cuenta como Inactiva.</summary>
    public bool EsInactiva(string sistema, string db)
    {
        // A blank database name, or a system with no rows at all, is never treated as Inactive.
        // For example, with payroll catalogued, an unregistered payroll database returns true,
        // while any database of an uncatalogued system returns false.
        if (string.IsNullOrWhiteSpace(db) || !ActualizarCache().TryGetValue(sistema, out var por))
            return false;
        if (!por.TryGetValue(db, out var estado)) return true;
        return estado != EstadoAutoridadEmpresas.Activa;
    }

    /// <summary>
    /// Conteo externo de las empresas Comerciales en uso. Si es null (o falla), se cuentan las
    /// Activas del catálogo.
    /// </summary>
    public static Func<int>? ContarComerciales { get; set; }

    /// <summary>Empresas Activas por sistema (para Comercial, el conteo de <see cref="ContarComerciales"/>
    /// cuando está disponible).</summary>
    public Dictionary<string, int> UsoPorSistema()
    {
        // Takes one snapshot, so all three counts come from the same read.
        var cache = ActualizarCache();
        int comercial;
        try
        {
            // Falls back to the catalog count when the delegate is unset or throws. A returned
            // value, even zero, is used as is.
            comercial = ContarComerciales?.Invoke() ?? Contar(Comercial);
        }
        catch { comercial = Contar(Comercial); }
        return new()
        {
            [Comercial]         = comercial,
            [Nomina]            = Contar(Nomina),
            [Contabilidad]      = Contar(Contabilidad),
        };

        // Counts only rows whose status equals the Active value exactly. Inactive rows and any
        // other text are not counted.
        int Contar(string sistema)
            => cache.TryGetValue(sistema, out var por) ? por.Values.Count(v => v == EstadoAutoridadEmpresas.Activa) : 0;
    }

    /// <summary>
    /// Si activar una empresa del <paramref name="sistema"/> no lo permite la licencia: devuelve el texto
    /// de rechazo (el sistema no está incluido, o ya se cubren todas las empresas que permite) o
    /// <c>null</c> si la licencia lo permite.
    /// </summary>
    public string? NoPermiteActivar(string sistema, LicenseInfo? lic, string nombreSistema)
    {
        // No licence, or an invalid one, returns null, so nothing is blocked here.
        if (lic is null || !lic.IsValid) return null;
        if (!lic.SistemaActivo(sistema))
            return $"Tu licencia no incluye {nombreSistema}; no se puede activar esta base.";
        // Applies only when the licence returns a limit. For example, a limit of 3 with 3 Active
        // companies gives 3 >= 3, and the text reads "las 3 empresas". A null limit allows any
        // number.
        if (lic.EmpresasPermitidas(sistema) is { } mensual && UsoPorSistema()[sistema] >= mensual)
            return $"Ya se cubren las {mensual} {(mensual == 1 ? "empresa" : "empresas")} que permite tu licencia {nombreSistema}; para activar esta base da de baja otra primero (los datos se conservan). Para usar más empresas actualiza tu plan.";
        return null;
    }

    /// <summary>¿El <paramref name="sistema"/> tiene alguna empresa marcada Activa (consume cuota)?</summary>
    public bool TieneActivadas(string sistema)
        => ActualizarCache().TryGetValue(sistema, out var por) && por.Values.Any(v => v == EstadoAutoridadEmpresas.Activa);

    /// <summary>¿El sistema tiene al menos una empresa Activa, o no tiene catálogo (no se gobierna)?</summary>
    public bool HayActivas(string sistema)
        => !ActualizarCache().TryGetValue(sistema, out var por) || por.Values.Any(v => v == EstadoAutoridadEmpresas.Activa);

    /// <summary>Estado (Activa/Inactiva) de una empresa en el catálogo; <c>null</c> si no está.</summary>
    public string? Estado(string sistema, string db)
        => ActualizarCache().TryGetValue(sistema, out var por) && por.TryGetValue(db, out var e) ? e : null;

    /// <summary>Todas las empresas del catálogo.</summary>
    public List<Fila> Lista()
    {
        using var c = Abrir();
        if (c is null) return new List<Fila>();
        Asegurar();
        return c.Query<Fila>(
            @"SELECT Sistema, BaseDatos, Nombre, Rfc, Estado, FechaActivacion, ActivadaPor,
                     FechaCambio, CambiadaPor, UltimoError
                FROM dbo.MaestraEmpresas
               ORDER BY Sistema, BaseDatos").ToList();
    }

    /// <summary>Registra o cambia el estado de una empresa del catálogo.</summary>
    public void Cambiar(string sistema, string db, string? nombre, string? rfc, string estado, string? usuario, string? error = null)
    {
        // Throws when no connection is configured, unlike most readers here.
        using var c = Abrir();
        if (c is null) throw new InvalidOperationException("No hay conexión configurada.");
        Asegurar();
        // Upsert keyed on (Sistema, BaseDatos). A null name or RFC keeps the stored value, while
        // UltimoError is always overwritten, so a null error clears it. Going from Inactive to
        // Active sets the activation time and user, repeating Active keeps them, and any other
        // status clears them.
        c.Execute(@"MERGE dbo.MaestraEmpresas AS t
                    USING (SELECT @s AS Sistema, @db AS BaseDatos) AS src
                       ON t.Sistema = src.Sistema AND t.BaseDatos = src.BaseDatos
                    WHEN MATCHED THEN UPDATE SET
                         Nombre = COALESCE(@n, t.Nombre),
                         Rfc = COALESCE(@r, t.Rfc),
                         FechaActivacion = CASE WHEN @e = 'Activa' AND t.Estado <> 'Activa' THEN SYSUTCDATETIME()
                                                WHEN @e = 'Activa' THEN t.FechaActivacion ELSE NULL END,
                         ActivadaPor = CASE WHEN @e = 'Activa' AND t.Estado <> 'Activa' THEN @u
                                            WHEN @e = 'Activa' THEN t.ActivadaPor ELSE NULL END,
                         Estado = @e,
                         FechaCambio = SYSUTCDATETIME(),
                         CambiadaPor = @u,
                         UltimoError = @err
                    WHEN NOT MATCHED THEN
                         INSERT (Sistema, BaseDatos, Nombre, Rfc, Estado, FechaActivacion, ActivadaPor, FechaCambio, CambiadaPor, UltimoError)
                         VALUES (@s, @db, @n, @r, @e,
                                 CASE WHEN @e = 'Activa' THEN SYSUTCDATETIME() END,
                                 CASE WHEN @e = 'Activa' THEN @u END,
                                 SYSUTCDATETIME(), @u, @err);",
            new { s = sistema, db, n = nombre, r = rfc, e = estado, u = usuario, err = error });
        // Reloads the snapshot so quota checks made right after a status change see the new count.
        Invalidar();
    }

    /// <summary>
    /// Siembra el catálogo: las empresas Comerciales se agregan siempre (las ya registradas sólo
    /// completan nombre y RFC, sin tocar su estado); las de Nómina sólo la primera vez que el sistema
    /// entra al catálogo.
    /// </summary>
    public void Sembrar(IEnumerable<(string db, string nombre, string rfc)> comerciales, IEnumerable<(string db, string nombre, string rfc)> nominasConPersonal)
    {
        // The whole seeding runs in one try block, so a failure midway keeps the rows already
        // written and is only logged.
        try
        {
            Asegurar();
            using var c = Abrir();
            if (c is null) return;
            // Checked once, before any insert, so the payroll seed happens only while the table
            // holds no payroll rows at all.
            bool nominaSembrada = c.ExecuteScalar<int>(
                "SELECT COUNT(*) FROM dbo.MaestraEmpresas WHERE Sistema=@s", new { s = Nomina }) > 0;
            foreach (var (db, n, r) in comerciales)
            {
                // New commercial companies start Active with an activation time. Existing ones
                // only fill a null name or RFC, and their status is left unchanged.
                c.Execute(@"IF NOT EXISTS (SELECT 1 FROM dbo.MaestraEmpresas WHERE Sistema=@s AND BaseDatos=@db)
                                INSERT INTO dbo.MaestraEmpresas (Sistema, BaseDatos, Nombre, Rfc, Estado, FechaActivacion)
                                VALUES (@s, @db, @n, @r, 'Activa', SYSUTCDATETIME())
                            ELSE
                                UPDATE dbo.MaestraEmpresas
                                   SET Nombre = COALESCE(Nombre, @n), Rfc = COALESCE(Rfc, @r)
                                 WHERE Sistema=@s AND BaseDatos=@db",
                    new { s = Comercial, db, n, r });
            }
            // Once any payroll row exists, later seeds add no payroll companies, so companies
            // removed or deactivated by hand are not brought back.
            if (!nominaSembrada)
            {
                foreach (var (db, n, r) in nominasConPersonal)
                {
                    c.Execute(@"IF NOT EXISTS (SELECT 1 FROM dbo.MaestraEmpresas WHERE Sistema=@s AND BaseDatos=@db)
                                    INSERT INTO dbo.MaestraEmpresas (Sistema, BaseDatos, Nombre, Rfc, Estado, FechaActivacion)
                                    VALUES (@s, @db, @n, @r, 'Activa', SYSUTCDATETIME())",
                        new { s = Nomina, db, n, r });
                }
            }
            Invalidar();
        }
        catch (Exception ex)
        {
            _log.LogDebug(ex, "Catálogo empresas: no se pudo sembrar el catálogo.");
        }
    }
}
